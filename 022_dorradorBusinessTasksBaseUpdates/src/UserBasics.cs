/*
 * Validates and saves a user's basic data from the dialog's original and new XML values. It either
 * updates an existing tsUsers row or creates a new one with generated initials and a random
 * password. gbBaseUpdate first decides from oUpdate.sRecordID whether the record exists. It then
 * runs the checks that can reject the change: users in several databases, duplicate names, and
 * deactivating the permission administrator or the last active user. After that it writes tsUsers
 * and the linked tsUserDatabases, tsDatabaseUsers and tsUserGroupMembers rows. msGetInitialsByName
 * supplies the key for a new user, and msGetNewPassword supplies the password that is stored
 * hashed. On success, oUpdate.sNewRecordID and bReload tell the caller which record to show and
 * that it must reload.
 */
using System.Security.Cryptography;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using Extensions = dorrador.Sys.Data.Extensions;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Base.Updates.Users
{
    /// <summary>
    /// Update-Klasse für Baseinformationen Benutzer 
    /// </summary>
    public class UserBasics : IBaseUpdate
    {

        /// <summary>
        /// Ausführung des Basisupdate für User 
        /// </summary>
        /// <param name="oClientInfo">Benutzerinfo-Objekt</param>
        /// <param name="oUpdate">Updatestruktur</param>
        /// <returns>True falls erfolgreich</returns>
        public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
        {
            string sRecordID;
            string sErr = "";
            string sUpdate = "";
            string sFields = "";
            string sValues = "";
            string sSql = "";
            string sUserName = "";
            string sInitials;

            sRecordID = oUpdate.sRecordID;

            // An ID that matches no UserInitials in tsUsers is cleared both locally and in
            // oUpdate, so every later step treats the call as creating a new user.
            if (!DataMethods.gbDBExists(oClientInfo, "UserInitials", "tsUsers", "UserInitials=" + DataTools.gsStr2Sql(sRecordID)))
            {
                sRecordID = "";
                oUpdate.sRecordID = "";
            }
            // Beim Einrichten muss der Benutzer (noch) in die Datenbank gespeichert werden. Da der Benutzer aber ASP1 ist
            // Befinden wir uns im Kunden-Setup und in den  richtigen Datenbank Befindet man sich im normalen SETUP und in der Datenbank mit WFData..
            // Damit man auch im wfschema anlegen kann muss hier asp1 erlaubt werden..
            bool Som;
            // Som is true for the ASP1 or ASP2 editions, or when the current database name starts
            // with "wfdata". Only when Som is true does the multi-database check below reject the
            // change.
            if (Editions.gbCheckAppEditions(oClientInfo, "ASP1") || Editions.gbCheckAppEditions(oClientInfo, "ASP2"))
                Som = true;
            else
                Som = false;
            // LCase on the first six characters makes the comparison ignore letter case, e.g.
            // "WFData_X" yields "wfdata".
            if (StringFunctions.LCase(StringFunctions.Left(oClientInfo.oClientProperties.get_sCurrentDatabase(), 6)) == "wfdata")
                Som = true;
            
            // Ermitteln ob Benutzer in mehreren Datenbanken aktiv ist
            // Derzeit überhaupt keine Änderungen zulässig
            if (DataMethods.glGetDBCount(oClientInfo, "tsUserDatabases", "UserID =" + DataTools.gsStr2Sql(sRecordID), "DataBaseName") > 1)
            {
                // A user linked to more than one database in tsUserDatabases can only be changed
                // while Som is false. With Som true, the error is added and nothing is written.
                if (Som)
                {
                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Dieser Benutzer ist in mehreren Datenbanken aktiv und kann daher nicht geändert werden."));
                    return false;
                }
            }
            // The user name is mandatory for both creating and editing, and an empty value stops
            // the method before any database write.
            sUserName = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtUserName");

            if (Extensions.bIsNullOrEmpty(sUserName))
            {
                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie einen Benutzernamen an."));
                return false;
            }
            else
            {
                // Prüfen ob Benutzername bereits vorhanden ist
                if (Extensions.bIsNullOrEmpty(sRecordID))
                {
                    //---- Neu anlegen
                    if (DataMethods.gbDBExists(oClientInfo, "UserInitials", "tsUsers", "UserName=" + DataTools.gsStr2Sql(sUserName)))
                    {
                        // For a new user, any existing row with this name is a conflict.
                        oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Ein Benutzer mit diesem Benutzernamen existiert bereits. Bitte wählen Sie einen anderen Benutzernamen."));
                        return false;
                    }
                }
                else
                {
                    //---- Bearbeiten
                    if (DataMethods.gbDBExists(oClientInfo, "UserInitials", "tsUsers", "UserName=" + DataTools.gsStr2Sql(sUserName) + " AND UserInitials<>" + DataTools.gsStr2Sql(sRecordID)))
                    {
                        // When editing, the user's own row is excluded through UserInitials<>, so
                        // saving the record with its current name is allowed.
                        oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Ein Benutzer mit diesem Benutzernamen existiert bereits. Bitte wählen Sie einen anderen Benutzernamen."));
                        return false;
                    }
                }
               // Wenn Updatemodus auf InActive gesetzt wird -> Prüfung auf Aktive Benutzer auch im .Data
                if (Extensions.bIsNotNullOrEmpty(sRecordID))
                {
                    // bInActive is the stored state. The two checks below run only when a user
                    // changes from active to inactive, not for a user who is already inactive or
                    // is being reactivated.
                    bool bInActive = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "chkInActive"));

                    if (DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "chkInActive")) && !bInActive)
                    {
                        // The permission administrator's initials are read from tsSecBaseData in
                        // the data source, and deactivating exactly that user is refused.
                        string sAdmin = DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tsSecBaseData", "PropertyName='AdminUser'", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (sAdmin == sRecordID)
                        {
                            // Prüfung für wfData: Berechtigungsadministrator nicht deaktivierbar
                            oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Dieser Benutzer ist als Berechtigungsadministrator eingetragen und kann daher nicht deaktiviert werden."));
                            return false;
                        }
                        // Looks for some other active user (InActive=0) linked to the current
                        // database. If none exists, deactivating this one would leave the database
                        // without an active user, so the change is refused.
                        if (!DataMethods.gbDBExists(oClientInfo, "UserInitials", "tsUsers u INNER JOIN tsUserDatabases ud ON u.UserInitials=ud.UserID", "ud.UserID<>" + DataTools.gsStr2Sql(sRecordID) + " AND u.InActive=0  AND ud.DatabaseName=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.get_sCurrentDatabase())))
                        {
                            oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Mindestens ein Benutzer für diese Datenbank muss aktiv bleiben."));
                            return false;
                        }
                    }
                }
                ///-----------------------Bearbeiten

                if (Extensions.bIsNotNullOrEmpty(sRecordID))
                {
                    // Update
                    if (!TableDefFunctions.gbBuildUpdateExpression(oClientInfo, oUpdate.sXmlOrigValues, oUpdate.sXmlNewValues, oUpdate.sAppPath + "/ie50/system/usermanagement/users/tableUserBasics.xml", ref sUpdate, ref sErr, true))
                    {
                        // gbBuildUpdateExpression compares the original and new values using the
                        // field definitions in tableUserBasics.xml. Its error text is passed on
                        // unchanged to the client's error list.
                        oClientInfo.oErrors.bAdd(0, sErr);
                        return false;
                    }

                    // An empty sUpdate means no field changed. In that case the tsUsers update and
                    // the tsDatabaseUsers and group syncing below are all skipped.
                    if (Extensions.bIsNotNullOrEmpty(sUpdate))
                    {
                        // Benutzer updaten
                        if (DataMethods2.glDBUpdate(oClientInfo, "tsUsers", sUpdate, "UserInitials=" + DataTools.gsStr2Sql(sRecordID)) != 1)
                            return false;

                        // Benutzer in tsDatabaseUsers auf Client-Ebene updaten
                        sUserName = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtUserDesc", "");
                        // The name stored in tsDatabaseUsers is the description if one is given,
                        // otherwise the user name. For example, an empty txtUserDesc with
                        // txtUserName "user1" stores "user1".
                        if (Extensions.bIsNullOrEmpty(sUserName))
                            sUserName = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtUserName", "");

                        // tsDatabaseUsers is checked in the data source. A missing row is inserted
                        // and must affect exactly one row; an existing row gets its name and
                        // UserType 0 overwritten.
                        if (!DataMethods.gbDBExists(oClientInfo, "UserInitials", "tsDatabaseUsers", "UserInitials=" + DataTools.gsStr2Sql(sRecordID), PublicEnums.wfEnumDataSources.wfDataSourceData))
                        {
                            sSql = "INSERT INTO tsDatabaseUsers(UserInitials,UserName,UserType) VALUES(" + DataTools.gsStr2Sql(sRecordID) + "," + DataTools.gsStr2Sql(sUserName) + ",0)";
                            if (DataMethods2.glDBExecute(oClientInfo, sSql) != 1)
                                return false;
                        }
                        else
                        {
                            sSql = "UserName=" + DataTools.gsStr2Sql(sUserName) + ",UserType=0";
                            DataMethods2.glDBUpdate(oClientInfo, "tsDatabaseUsers", sSql, "UserInitials=" + DataTools.gsStr2Sql(sRecordID), PublicEnums.wfEnumDataSources.wfDataSourceData);
                        }

                        // Gruppenmitgliedschaften updaten
                        if (!DataMethods.gbDBExists(oClientInfo, "MemberName", "tsUserGroupMembers", "MemberName=" + DataTools.gsStr2Sql(sRecordID) + " AND UserGroup='AL001' AND MemberType=0", PublicEnums.wfEnumDataSources.wfDataSourceData))
                        {
                            // Membership in group AL001 with MemberType 0 is added only when
                            // absent, so repeated saves create no duplicate rows.
                            sSql = "" + " INSERT tsUserGroupMembers(UserGroup,MemberName,MemberType) " + " VALUES ('AL001'," + DataTools.gsStr2Sql(sRecordID) + ",0)";
                            DataMethods2.glDBExecute(oClientInfo, sSql);
                        }
                    }
                }

                else
                {
                    //---- Neu anlegen

                    if (Extensions.bIsNullOrEmpty(XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtUserName")))
                        return false;

                    // The initials are generated before the insert expression is built because
                    // they serve both as the UserInitials value and as input to the password hash.
                    sInitials = msGetInitialsByName(oClientInfo, XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtUserName"));

                    // Insert-Statement bauen
                    if (!TableDefFunctions.gbBuildInsertExpression(oClientInfo, oUpdate.sXmlNewValues, oUpdate.sAppPath + "/ie50/system/usermanagement/users/tableUserBasics.xml", ref sFields, ref sValues, ref sErr, true))
                    {
                        oClientInfo.oErrors.bAdd(0, sErr);
                        return false;
                    }

                    // Columns the table definition did not supply are appended here; InStr with
                    // the case-insensitive flag returns 0 when a name is absent. A new user gets
                    // UserNewsletter -1 and the hash of a random eight-letter password computed
                    // together with the generated initials.
                    if (Extensions.bIsNotNullOrEmpty(sFields))
                    {
                        if (StringFunctions.InStr(1, sFields, "UserInitials", true) == 0)
                        {
                            sFields += ",UserInitials";
                            sValues += "," + DataTools.gsStr2Sql(sInitials);
                        }
                        if (StringFunctions.InStr(1, sFields, "UserNewsletter", true) == 0)
                        {
                            sFields += ",UserNewsletter";
                            sValues += ",-1";
                        }
                        if (StringFunctions.InStr(1, sFields, "UserPWD", true) == 0)
                        {
                            sFields += ",UserPWD";
                            sValues += "," + DataTools.gsStr2Sql(UserPwd.gsGetPWDHash(oClientInfo, sInitials, msGetNewPassword()));
                        }
                    }
                    // Insert-Statement erstellen und ausführen
                    sUpdate = "INSERT INTO tsUsers(" + sFields + ") VALUES (" + sValues + ")";
                    // The tsUsers insert must report exactly one affected row. Only then is the
                    // new key published through sNewRecordID.
                    if (DataMethods2.glDBExecute(oClientInfo, sUpdate, PublicEnums.wfEnumDataSources.wfDataSourceData) == 1)
                    {
                        oUpdate.sNewRecordID = sInitials;
                    }
                    else
                        return false;
                    // Benutzer anlegen
                    sUpdate = "INSERT INTO tsUserDatabases(UserID, DatabaseName) " + " VALUES(" + sInitials.gs2Sql() + ", " + oClientInfo.oClientProperties.get_sCurrentDatabase().gs2Sql() + ");";
                    // Links the new user to the current database. This is the table that the
                    // multi-database count and the active-user check read.
                    if (DataMethods2.glDBExecute(oClientInfo, sUpdate, PublicEnums.wfEnumDataSources.wfDataSourceData) != 1)
                        return false;
                    // ... auch übers wfDorrador anlegen
                    sUserName = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtUserDesc", "");
                    // Applies the same description fallback as the edit branch, here for the
                    // generated initials.
                    if (Extensions.bIsNullOrEmpty(sUserName))
                        sUserName = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtUserName", "");

                    if (!DataMethods.gbDBExists(oClientInfo, "UserInitials", "tsDatabaseUsers", "UserInitials=" + DataTools.gsStr2Sql(sInitials), PublicEnums.wfEnumDataSources.wfDataSourceData))
                    {
                        sSql = "INSERT INTO tsDatabaseUsers(UserInitials,UserName,UserType) VALUES(" + DataTools.gsStr2Sql(sInitials) + "," + DataTools.gsStr2Sql(sUserName) + ",0)";
                        if (DataMethods2.glDBExecute(oClientInfo, sSql) != 1)
                            return false;
                    }
                    else
                    {
                        sSql = "UserName=" + DataTools.gsStr2Sql(sUserName) + ",UserType=0";
                        DataMethods2.glDBUpdate(oClientInfo, "tsDatabaseUsers", sSql, "UserInitials=" + DataTools.gsStr2Sql(sInitials), PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }

                    // Anlegen eines Standardgruppeneintrages
                    if (!DataMethods.gbDBExists(oClientInfo, "MemberName", "tsUserGroupMembers", "MemberName=" + DataTools.gsStr2Sql(sInitials) + " AND UserGroup='AL001' AND MemberType=0", PublicEnums.wfEnumDataSources.wfDataSourceData))
                    {
                        // Every new user becomes a member of group AL001 unless such a row already
                        // exists.
                        sSql = "" + " INSERT tsUserGroupMembers(UserGroup,MemberName,MemberType) " + " VALUES ('AL001'," + DataTools.gsStr2Sql(sInitials) + ",0)";
                        DataMethods2.glDBExecute(oClientInfo, sSql);
                    }
                    // sNewRecordID is set again once all related rows are written; it holds the
                    // same initials as after the tsUsers insert.
                    oUpdate.sNewRecordID = sInitials;
                }
            }
            // bReload is set on every successful path, including an edit in which no field
            // changed.
            oUpdate.bReload = true;

            return true;
        }
        /// <summary>
        /// Ermitteln der Benutzerkennung aus dem Benutzernamen 
        /// </summary>
        /// <param name="oClientInfo">Benutzerinfo-Objekt</param>
        /// <param name="sUserName">Benutzername</param>
        /// <returns>Benutzerkennung</returns>
        private string msGetInitialsByName(dorrador.Sys.Data.ClientInfo oClientInfo, string sUserName)
        {
            string sResult;
            string sSql;

            // Umlauts and ß are spelled out, and the LIKE wildcards % and _ are removed, so the
            // first two characters form a plain prefix for the pattern below.
            sSql = sUserName;

            sSql = StringFunctions.Replace(sSql, "ä", "ae");
            sSql = StringFunctions.Replace(sSql, "Ä", "Ae");
            sSql = StringFunctions.Replace(sSql, "ö", "oe");
            sSql = StringFunctions.Replace(sSql, "Ö", "Oe");
            sSql = StringFunctions.Replace(sSql, "ü", "ue");
            sSql = StringFunctions.Replace(sSql, "Ü", "Ue");
            sSql = StringFunctions.Replace(sSql, "ß", "ss");
            sSql = StringFunctions.Replace(sSql, "%", "");
            sSql = StringFunctions.Replace(sSql, "_", "");

            // The prefix is the first two characters in upper case; for example, "Übung" becomes
            // "Uebung" and the prefix "UE".
            sResult = StringFunctions.UCase(StringFunctions.Left(sSql, 2));

            // Each '_' in the pattern matches one character, so "UE___" finds five-character
            // initials with this prefix. With no match, the sequence starts from "000".
            string sTemp = DataMethods.gsGetDBValue(oClientInfo, "MAX(UserInitials)", "tsUsers", "UserInitials LIKE " + DataTools.gsStr2Sql(sResult + "___"), "");
            if (sTemp.bIsNullOrEmpty()) sTemp = "000";
            int nSequence;
            int i = 1;

            // The number is the last three characters of the highest existing value plus i, padded
            // to three digits. For example, MAX "UE004" gives 4+1=5 and "UE005".
            nSequence = DataTypeFunctions.glCInt(StringFunctions.Right(sTemp, 3)) + i;
            sResult += StringFunctions.Right("000" + DataTypeFunctions.gsCStr(nSequence), 3);
            string sSelect = sResult;

            // Candidates are checked against group initials in tsUserGroups. Each clash raises i
            // and tries the next number (UE005 taken leads to UE006), until a free value is found
            // or i reaches 999.
            while (DataMethods.gbDBExists(oClientInfo, "UserGroupInitials", "tsUserGroups", "UserGroupInitials like " + DataTools.gsStr2Sql(sSelect), PublicEnums.wfEnumDataSources.wfDataSourceData) && !(i == 999))
            {
                i++;

                nSequence = DataTypeFunctions.glCInt(StringFunctions.Right(sTemp, 3)) + i;
                sResult = StringFunctions.UCase(StringFunctions.Left(sSql, 2));
                sResult += StringFunctions.Right("000" + DataTypeFunctions.gsCStr(nSequence), 3);
                sSelect = sResult;
            }
            return sSelect;
        }
        /// <summary>
        /// neues zufälliges Passwort
        /// </summary>
        /// <returns>neues Passwort</returns>
        private string msGetNewPassword()
        {
            int nTemp;
            string sPWD = "";

            // Builds eight characters from a cryptographic random source, drawing one byte at a
            // time.
            using (RandomNumberGenerator oRandom = RandomNumberGenerator.Create())
            {
                byte[] aBuffer = new byte[1];
                for (int i = 1; i <= 8; i++)
                {
                    do
                    {
                        // Bytes 234–255 are drawn again. Since 234 is 9×26, the kept values 0–233
                        // give each of the 26 remainders exactly nine times, so every letter has
                        // equal odds.
                        oRandom.GetBytes(aBuffer);
                    } while (aBuffer[0] >= 234);
                    // 65 plus a remainder of 0–25 gives codes 65–90, the ASCII capitals A to Z;
                    // e.g. byte 30 gives 65+4=69, "E".
                    nTemp = 65 + aBuffer[0] % 26;
                    sPWD += StringFunctions.Chr(nTemp);
                }
            }

            return sPWD;
        }

    }
}
