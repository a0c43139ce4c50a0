/*
 * Builds SQL WHERE fragments that limit which records of an entity a user may read or write, and
 * checks single records against them. Two flags in tsSecBaseData are read once per session and
 * gate everything: when either is off, the clause is empty and every check passes.
 * gsGetEntityPermissionClause combines an automatic representative filter with allow and deny
 * rules from the tsSecRecord or tsSecRecordWrite tables, grouped by field and joined with
 * gsClauseAnd, and then lets an after-event handler rewrite the result. The record checks add a
 * key comparison from msGetEntityClause and use gbDBExists to test whether the record still
 * matches.
 */
using System;
using System.Globalization;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using static dorrador.Sys.Tools.StringFunctions;
using static dorrador.Sys.Tools.BooleanFunctions;
using static dorrador.Sys.Tools.DataTypeFunctions;
using static dorrador.Sys.Data.Extensions;
using static dorrador.Sys.Data.DataMethods;
using static dorrador.Sys.Data.DataTools;

namespace dorrador.Sys.Permissions
{
    /// <summary>
    /// Holds only static members and keeps no state of its own; all caching goes through the
    /// session cache and the global cache of the passed ClientInfo.
    /// </summary>
    public class EntityPermissions
    {
        /// <summary>
        /// Returns true only when both the general UsePermissions property and the
        /// UseEntityPermissions property are nonzero. Each flag is stored in the session cache as
        /// "0" or "-1", so the database is read at most once per flag per session; an empty cached
        /// value means the flag is not loaded yet.
        /// </summary>
        public static bool gbUseEntityPermissions(ClientInfo oClientInfo)
        {
            var sTemp = oClientInfo.oSessionCache.gsGetValue("Permissions", "Permissions", "Use", "");
            if (bIsNullOrEmpty(sTemp))
            {
                // A missing row yields the default 0, which counts as switched off.
                if (glGetDBValue(oClientInfo, "PropertyValue", "tsSecBaseData", "PropertyName='UsePermissions'", 0) == 0) { sTemp = "0"; }
                else sTemp = "-1";
                oClientInfo.oSessionCache.gbSetValue("Permissions", "Permissions", "Use", sTemp);
            }
            // While the general flag is off, the entity flag is neither read nor cached.
            if (sTemp == "0") return false;
            sTemp = oClientInfo.oSessionCache.gsGetValue("Permissions", "EntityPermissions", "Use", "");
            if (bIsNullOrEmpty(sTemp))
            {
                if (glGetDBValue(oClientInfo, "PropertyValue", "tsSecBaseData", "PropertyName='UseEntityPermissions'", 0) == 0) { sTemp = "0"; }
                else sTemp = "-1";
                oClientInfo.oSessionCache.gbSetValue("Permissions", "EntityPermissions", "Use", sTemp);
            }
            if (sTemp == "0") return false;
            return true;
        }
        /// <summary>
        /// Read variant, which forwards with bWrite set to false.
        /// </summary>
        public static string gsGetEntityPermissionClause(ClientInfo oClientInfo, string sEntity, string sUserName = "")
        { return gsGetEntityPermissionClause(oClientInfo, sEntity, sUserName, false); }
        /// <summary>
        /// Returns an empty string, which callers treat as no restriction, when permissions are
        /// off, the entity is unknown, its ID is 0 or its table name is missing. Otherwise the
        /// result is the AND of the auto-permission filter, one IN subquery per allowed field and
        /// one NOT IN subquery per denied field, as changed by any after-event handler.
        /// </summary>
        public static string gsGetEntityPermissionClause(ClientInfo oClientInfo, string sEntity, string sUserName, bool bWrite)
        {
            if (!gbUseEntityPermissions(oClientInfo)) return "";
            string sUserClause;
            string sUserClause2;
            string sItemUserClause = "";
            string sFieldName = "";
            string sSQLField;
            string sFilterClause = "";
            string sEntityTable;
            // A simulated user, when set, overrides any passed name; the current user is used only
            // when both are empty.
            string sUserInitLogin = Permissions.gsGetSimUser(oClientInfo);
            if (bIsNotNullOrEmpty(sUserInitLogin)) sUserName = sUserInitLogin;
            if (bIsNullOrEmpty(sUserName)) sUserName = oClientInfo.oClientProperties.sCurrentUser;
            var sTemp = oClientInfo.oSessionCache.gsGetValue("Entity", "EntityID", sEntity, "");
            // Entity ID and table name are cached in the session per entity name on top of the
            // global cache lookup, so repeat calls skip both lookups.
            if (bIsNullOrEmpty(sTemp)) { sTemp = gsGetDBValueGlobalCache(oClientInfo, "EntityID", "tsEntities", "EntityName=" + gsStr2Sql(sEntity), "", PublicEnums.wfEnumDataSources.wfDataSourceSystem); oClientInfo.oSessionCache.gbSetValue("Entity", "EntityID", sEntity, sTemp); }
            if (bIsNullOrEmpty(sTemp) || sTemp == "0") return "";
            int lEntityID = glCInt(sTemp);
            if (lEntityID == 0) return "";

            sTemp = oClientInfo.oSessionCache.gsGetValue("Entity", "EntityTable", sEntity, "");
            if (bIsNullOrEmpty(sTemp)) { sTemp = gsGetDBValueGlobalCache(oClientInfo, "DBTableName", "tsEntities", "EntityName=" + gsStr2Sql(sEntity), "", PublicEnums.wfEnumDataSources.wfDataSourceSystem); oClientInfo.oSessionCache.gbSetValue("Entity", "EntityTable", sEntity, sTemp); }
            if (bIsNullOrEmpty(sTemp)) return "";
            sEntityTable = sTemp;

            // Autopermission auswerten
            sFilterClause = "";
            string sAutoPerField = "";
            // The auto filter applies only to users flagged with UseAutoPermissions. The entity
            // also needs a Representatives field whose edition check passes and that is not listed
            // in AutoPermissions_ExcludeFields.
            if (gbGetDBValue(oClientInfo, "UseAutoPermissions", "tsDatabaseUsers", "UserInitials=" + gsStr2Sql(sUserName)))
            {
                sAutoPerField = gsGetDBValue(oClientInfo, "FieldName", "tsEntityPermissions", "ReferenceEntity='Representatives' AND EntityID=" + lEntityID, "", PublicEnums.wfEnumDataSources.wfDataSourceSystem);
                if (bIsNotNullOrEmpty(sAutoPerField))
                {
                    string sEdi = gsGetDBValue(oClientInfo, "Edition", "tsEntityPermissions", "ReferenceEntity='Representatives' AND EntityID=" + lEntityID, "", PublicEnums.wfEnumDataSources.wfDataSourceSystem);
                    if (Editions.gbCheckDBEditions(oClientInfo, sEdi) == false) sAutoPerField = "";
                }
                string sExclude = gsGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='AutoPermissions_ExcludeFields'");
                // Both sides are wrapped in semicolons so that only whole Table.Field entries
                // match. For example, the list tdA.X;tdB.Y becomes ;tdA.X;tdB.Y; and is searched
                // for ;tdA.X; exactly.
                if (InStr(-1, ";" + sExclude + ";", ";" + sEntityTable + "." + sAutoPerField + ";") > 0) sAutoPerField = "";
                if (bIsNotNullOrEmpty(sAutoPerField))
                {
                    var bNullAllowed = gbGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='AutoPermissions_NullAllowed'");
                    var lRepID = 0;
                    var sSubReps = "";
                    // The allowed list holds the sub-representatives, then 0 if null values are
                    // allowed, then the user's own ID. For example, rep 5 with descendants 9,7,8
                    // and nulls allowed gives 9,7,8,0,5. A user with representative ID 0 gets no
                    // auto filter at all.
                    lRepID = glGetDBValue(oClientInfo, "RepresentativeID", "tsDatabaseUsers", "UserInitials=" + gsStr2Sql(sUserName));
                    if (lRepID != 0)
                    {
                       sSubReps = gsGetSubRepresentatives(oClientInfo, lRepID, true);
                       if (bIsNotNullOrEmpty(sSubReps)) sSubReps += ",";
                       if (bNullAllowed) sSubReps += "0,";
                       sSubReps += lRepID;
                    }
                    if (bIsNotNullOrEmpty(sSubReps))
                    {
                        // When nulls are allowed, the IS NULL alternative lets unassigned records
                        // through, and the 0 in the list lets zero values through as well.
                        if (bNullAllowed)
                            sFilterClause = "(" + sEntityTable + "." + sAutoPerField + " IN(" + sSubReps + ") OR " + sEntityTable + "." + sAutoPerField + " IS NULL) ";
                        else
                            sFilterClause = sEntityTable + "." + sAutoPerField + " IN(" + sSubReps + ")";
                        // Adresse
                        if (gbGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='AutoPermissions_OwnAddressAllowed'") && sEntityTable == "tdAddresses")
                        {
                            // For tdAddresses, the representative's own address is ORed in, so it
                            // stays visible even when it falls outside the representative filter.
                            int lAdresse = glGetDBValue(oClientInfo, "AddressID", "tdRepresentatives", "RepresentativeID=" + lRepID);
                            sFilterClause = "(" + sFilterClause + " OR tdAddresses.AddressID=" + lAdresse + ")";
                        }
                    }
                }
            }
            // Datensatz Rechte auswerten
            sUserClause = PermissionInfos.gsGetUserGroups(oClientInfo, sUserName, false, true);
            // Rules match either the user itself with UserType 0 or any of the user's groups with
            // UserType -1.
            sUserClause2 = "(UserName=" + gsStr2Sql(sUserName) + " AND UserType=0) ";
            if (bIsNotNullOrEmpty(sUserClause)) { sUserClause2 = "(" + sUserClause2 + " OR (UserName IN(" + sUserClause + ") AND UserType=-1) )"; }

            // The flag is cached as the text of a bool, True or False, and gbCBool turns it back
            // into a bool.
            sTemp = oClientInfo.oSessionCache.gsGetValue("Permissions", "Entity", "CheckFieldType", "");
            if (bIsNullOrEmpty(sTemp))
            {
                sTemp = gbGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='EntityPermissionsCheckFieldType'").ToString();
                oClientInfo.oSessionCache.gbSetValue("Permissions", "Entity", "CheckFieldType", sTemp);
            }
            var bCheckFieldType = gbCBool((sTemp));
            var sDBTablePrefix = "tsSecRecord";
            // Write checks run the same logic against the tsSecRecordWrite tables instead of
            // tsSecRecord.
            if (bWrite) sDBTablePrefix = "tsSecRecordWrite";
            // Rows are ordered by FieldName, and the grouping loop below relies on this: all rules
            // for one field are adjacent.
            var rs = grsGetDBRecordsetCache(oClientInfo, "FieldName, UserName, UserType", sDBTablePrefix + "Permissions WITH (NOLOCK)", "EntityID=" + lEntityID + " AND CheckPermissions=-1 AND " + sUserClause2, "", "FieldName");
            sFieldName = "";
            // This is a control-break loop: rows for the same field gather their user conditions
            // in sItemUserClause, and a field's clause is built only when the next row has a
            // different field. For example, rows (Division, alice, 0), (Division, Sales, -1),
            // (Region, alice, 0) OR the two Division users together, emit the Division clause on
            // the Region row, and leave Region for the code after the loop.
            while (!rs.EOF)
            {
                // The auto-permission field is skipped here because the auto filter above already
                // covers it.
                if (bIsNotNullOrEmpty(sFieldName) && sFieldName != rs[0].sValue && sFieldName != sAutoPerField)
                {
                    sSQLField = msGetSQLField(oClientInfo, lEntityID, sEntityTable, sFieldName, bCheckFieldType);
                    // Division fields use the expanded value list from msGetDivisionSubClause only
                    // when a division number is set; otherwise they are handled like any other
                    // field.
                    if ((Left(sFieldName, 8) == "Division"))
                    {
                        if ((oClientInfo.oClientProperties.lDivisionNr != 0))
                        {
                            sTemp = msGetDivisionSubClause(oClientInfo, lEntityID, sEntityTable, sDBTablePrefix, sFieldName, sSQLField,
                                                           sItemUserClause);
                        }
                        else
                        {
                            sTemp = sSQLField + " IN (SELECT FieldValue FROM " + sDBTablePrefix + "PermissionItems " +
                                    " WHERE EntityID=" + lEntityID + "   AND FieldName=" + gsStr2Sql(sFieldName) + "   AND (" + sItemUserClause + "))";
                        }
                    }
                    else
                    {
                        sTemp = sSQLField + " IN (SELECT FieldValue FROM " + sDBTablePrefix + "PermissionItems " +
                                " WHERE EntityID=" + lEntityID + "   AND FieldName=" + gsStr2Sql(sFieldName) + "   AND (" + sItemUserClause + "))";
                    }

                    sFilterClause = gsClauseAnd(sFilterClause, sTemp);
                    sItemUserClause = "";
                }
                // Starts a fresh user list when the field changes, including the case where the
                // previous field was skipped as the auto-permission field and its list was not
                // cleared above.
                if (bIsNotNullOrEmpty(sFieldName) && sFieldName != rs[0].sValue) sItemUserClause = "";

                sFieldName = rs[0].sValue;
                if (bIsNotNullOrEmpty(sItemUserClause)) sItemUserClause = sItemUserClause + " OR ";
                sItemUserClause = sItemUserClause + " ( UserName=" + gsStr2Sql(rs[1].sValue) + " AND UserType=" + rs[2].sValue + ") ";

                rs.MoveNext();
            }
            rs.Close();

            //letze FieldName
            if (bIsNotNullOrEmpty(sFieldName) && sFieldName != sAutoPerField)
            {
                sSQLField = msGetSQLField(oClientInfo, lEntityID, sEntityTable, sFieldName, bCheckFieldType);
                if ((Left(sFieldName, 8) == "Division"))
                {
                    if ((oClientInfo.oClientProperties.lDivisionNr != 0))
                    {
                        sTemp = msGetDivisionSubClause(oClientInfo, lEntityID, sEntityTable, sDBTablePrefix, sFieldName, sSQLField,
                                                       sItemUserClause);
                    }
                    else
                    {
                        sTemp = sSQLField + " IN (SELECT FieldValue FROM " + sDBTablePrefix + "PermissionItems " +
                                " WHERE EntityID=" + lEntityID + "   AND FieldName=" + gsStr2Sql(sFieldName) + "   AND (" + sItemUserClause + "))";
                    }
                }
                else
                {
                    sTemp = sSQLField + " IN (SELECT FieldValue FROM " + sDBTablePrefix + "PermissionItems " +
                            " WHERE EntityID=" + lEntityID + "   AND FieldName=" + gsStr2Sql(sFieldName) + "   AND (" + sItemUserClause + "))";
                }
                sFilterClause = gsClauseAnd(sFilterClause, sTemp);
            }

            // Deny Bedingungen bearbeiten
            sItemUserClause = "";
            sFieldName = "";

            // Deny rules are grouped the same way, but for them the auto-permission field is not
            // skipped.
            rs = grsGetDBRecordsetCache(oClientInfo, "FieldName, UserName, UserType", sDBTablePrefix + "Permissions WITH (NOLOCK)",
                                   "EntityID=" + lEntityID + " AND CheckDenyPermissions=-1 AND " + sUserClause2, "", "FieldName");
            while (!rs.EOF)
            {
                if (bIsNotNullOrEmpty(sFieldName) && sFieldName != rs[0].sValue)
                {
                    // Auswerten der bisherigen Auswertung
                    sSQLField = msGetSQLField(oClientInfo, lEntityID, sEntityTable, sFieldName, bCheckFieldType);
                    // A record is excluded when its value appears in the deny items of any
                    // matching user. Records whose field is NULL still pass, because NOT IN alone
                    // would drop them.
                    var sDenyTemp = "(" + sSQLField + " NOT IN (SELECT FieldValue FROM " + sDBTablePrefix + "DenyPermissionItems " +
                                    " WHERE EntityID=" + lEntityID + "   AND FieldName=" + gsStr2Sql(sFieldName) + "   AND (" + sItemUserClause + ") ) OR " +
                                    sEntityTable + "." + sFieldName + " IS NULL )";
                    sFilterClause = gsClauseAnd(sFilterClause, sDenyTemp);
                    sItemUserClause = "";
                }

                sFieldName = rs[0].sValue;
                if (bIsNotNullOrEmpty(sItemUserClause)) sItemUserClause = sItemUserClause + " OR ";
                sItemUserClause = sItemUserClause + " ( UserName=" + gsStr2Sql(rs[1].sValue) + " AND UserType=" + rs[2].sValue + ") ";

                rs.MoveNext();
            }
            rs.Close();

            //letze FieldName
            if (bIsNotNullOrEmpty(sFieldName))
            {
                sSQLField = msGetSQLField(oClientInfo, lEntityID, sEntityTable, sFieldName, bCheckFieldType);
                // Handles the final deny group that is left over after the loop.
                var sDenyTemp = "(" + sSQLField + " NOT IN (SELECT FieldValue FROM " + sDBTablePrefix + "DenyPermissionItems " +
                                " WHERE EntityID=" + lEntityID + "   AND FieldName=" + gsStr2Sql(sFieldName) + "   AND (" + sItemUserClause + ") ) OR " +
                                sEntityTable + "." + sFieldName + " IS NULL )";
                sFilterClause = gsClauseAnd(sFilterClause, sDenyTemp);
            }


            // Handlers of the GetEntityPermissionClause after-event receive the clause with its
            // context and may replace it; the value read back is what the caller gets.
            var data = new DynamicObject();
            data.set_Prop("Clause", sFilterClause);
            data.set_Prop("EntityName", sEntity);
            data.set_Prop("EntityID", lEntityID);
            data.set_Prop("UserName", sUserName);
            data.set_Prop("Write", bWrite);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "EntityPermissions", "GetEntityPermissionClause", "", data);
            sFilterClause = data.get_sProp("Clause", "");

            return sFilterClause;
        }
        /// <summary>
        /// Returns true when permissions are off, no read clause applies or the record key cannot
        /// be built; otherwise the record must exist under the read clause. For entities listed in
        /// tsAddressEntities, the linked address must also pass the Addresses read clause.
        /// </summary>
        public static bool gbGetEntityPermission(ClientInfo oClientInfo, string sEntity, object vntRecordID, string sUserName = "")
        {
            string sPermission = "";
            string sClause = "";
            string sField = "";
            string sTable = "";

            var ret = true;
            if (!gbUseEntityPermissions(oClientInfo)) return true;
            string sUserInitLogin = Permissions.gsGetSimUser(oClientInfo);
            if (bIsNotNullOrEmpty(sUserInitLogin)) sUserName = sUserInitLogin;
            sPermission = gsGetEntityPermissionClause(oClientInfo, sEntity, sUserName);

            if (bIsNotNullOrEmpty(sPermission))
            {
                sClause = msGetEntityClause(oClientInfo, sEntity, vntRecordID, ref sField, ref sTable);
                // Returning here also skips the address check below.
                if (bIsNullOrEmpty(sClause)) return true;
                ret = gbDBExists(oClientInfo, sField, sTable, gsClauseAnd(sPermission, sClause));
            }

            // The address check also runs when the entity itself had no restrictions, and in that
            // case it builds the key clause itself.
            if (ret)
            {
                if (gbDBExists(oClientInfo, "EntityName", "tsAddressEntities", "EntityName=" + gsStr2Sql(sEntity), PublicEnums.wfEnumDataSources.wfDataSourceSystem))
                {
                    if (bIsNullOrEmpty(sClause)) { sClause = msGetEntityClause(oClientInfo, sEntity, vntRecordID, ref sField, ref sTable); }
                    if (bIsNullOrEmpty(sClause)) return true;

                    var sFieldAddress = gsGetDBValueGlobalCache(oClientInfo, "AddressIDField", "tsAddressEntities", "EntityName=" + gsStr2Sql(sEntity), "", PublicEnums.wfEnumDataSources.wfDataSourceSystem);
                    // AddressIDField defaults to AddressID when it is not configured.
                    if (bIsNullOrEmpty(sFieldAddress)) sFieldAddress = "AddressID";
                    // The address ID is read from the record itself and then tested against
                    // tdAddresses with the Addresses clause for the same user.
                    var lAddressID = glGetDBValue(oClientInfo, sFieldAddress, sTable, sClause);
                    sPermission = gsGetEntityPermissionClause(oClientInfo, "Addresses", sUserName);

                    if (bIsNullOrEmpty(sPermission)) return true;
                    sClause = "AddressID=" + lAddressID;

                    ret = gbDBExists(oClientInfo, "AddressID", "tdAddresses", gsClauseAnd(sPermission, sClause));
                }
            }

            return ret;
        }
        /// <summary>
        /// Checks the record against the write clause only. Unlike the read check, it has no linked
        /// address check, and the user name is resolved only inside gsGetEntityPermissionClause.
        /// </summary>
        public static bool gbGetEntityWritePermission(ClientInfo oClientInfo, string sEntity, object vntRecordID, string sUserName = "")
        {
           string sField = "";
           string sTable = "";

            if (!gbUseEntityPermissions(oClientInfo)) return true;
            var sPermission = gsGetEntityPermissionClause(oClientInfo, sEntity, sUserName, true);

            if (bIsNullOrEmpty(sPermission)) return true;
            var sClause = msGetEntityClause(oClientInfo, sEntity, vntRecordID, ref sField, ref sTable);
            if (bIsNullOrEmpty(sClause)) return true;
            var sWhereClause = gsClauseAnd(sPermission, sClause);
            return gbDBExists(oClientInfo, sField, sTable, sWhereClause);
        }
        /// <summary>
        /// Builds Table.KeyField=value for one record from the entity's tsEntities row and returns
        /// the table and key field through the ref parameters for the caller's gbDBExists. Returns
        /// an empty string for an empty name or an unknown entity and then leaves the ref values
        /// unchanged.
        /// </summary>
        private static string msGetEntityClause(ClientInfo oClientInfo, string sEntity, object vntRecordID, ref string sRetField, ref string sRetTable)
        {
            if (bIsNullOrEmpty(sEntity)) return "";
            var rs = grsGetDBRecordsetGlobalCache(oClientInfo, "DBIndexField, DBIndexFieldType, DBTableName", "tsEntities", "EntityName=" + gsStr2Sql(sEntity), "", "", PublicEnums.wfEnumDataSources.wfDataSourceSystem);
            if (rs.EOF) return "";

            sRetTable = rs["DBTableName"].sValue;
            sRetField = rs["DBIndexField"].sValue;
            string sAusgabe;
            string sTemp = rs["DBTableName"].sValue + ".";
            // Index field types 0 and 3 are quoted as strings; every other type goes through
            // msGetNumericSQLValue.
            if ((rs["DBIndexFieldType"].lValue == 0 || rs["DBIndexFieldType"].lValue == 3))
                sAusgabe = sTemp + rs["DBIndexField"].sValue + "=" + gsStr2Sql(Convert.ToString(vntRecordID));
            else
                sAusgabe = sTemp + rs["DBIndexField"].sValue + "=" + msGetNumericSQLValue(vntRecordID);

            return sAusgabe;
        }

        /// <summary>
        /// Parses with the current culture and writes with the invariant one, so a decimal comma
        /// becomes a dot; for example, 1234,5 under a culture with comma decimals gives 1234.5.
        /// Text that does not parse is quoted as a string instead.
        /// </summary>
        private static string msGetNumericSQLValue(object vntValue)
        {
            string sValue = Convert.ToString(vntValue);
            if (decimal.TryParse(sValue, NumberStyles.Float, CultureInfo.CurrentCulture, out decimal dValue))
                return dValue.ToString(CultureInfo.InvariantCulture);
            return gsStr2Sql(sValue);
        }

        /// <summary>
        /// Returns a comma list of the representatives below the given one; when bRecursive is set,
        /// each child comes after its own descendants. For example, 5 with subs 7 and 8, where 7
        /// has sub 9, gives 9,7,8. An ID without subs gives an empty string.
        /// </summary>
        private static string gsGetSubRepresentatives(ClientInfo oClientInfo, int lRepresentativeID, bool bRecursive)
        {
            string sAusgabe = "";
            string sTemp = "";
            var rs = gfrsGetFastRecordset(oClientInfo, "RepresentativeSubID", "tdRepresentativesSub", "RepresentativeID=" + lRepresentativeID);
            while (!rs.EOF)
            {
                if ((bRecursive))
                {
                    sTemp = gsGetSubRepresentatives(oClientInfo, rs[0].lValue, true);
                    if (bIsNotNullOrEmpty(sTemp))
                    {
                        if (bIsNotNullOrEmpty(sAusgabe)) sAusgabe = sAusgabe + ",";
                        sAusgabe = sAusgabe + sTemp;
                    }
                }
                if (bIsNotNullOrEmpty(sAusgabe)) sAusgabe = sAusgabe + ",";
                sAusgabe = sAusgabe + rs[0].sValue;
                rs.MoveNext();
            }
            return sAusgabe;
        }

        /// <summary>
        /// With the check enabled, fields whose FieldType in tsEntityPermissions is 1 are wrapped
        /// in Convert(nvarchar, ...) so the column is compared as text; otherwise the plain
        /// Table.Field is used.
        /// </summary>
        private static string msGetSQLField(ClientInfo oClientInfo, int lEntityID, string sEntityTable, string sFieldName, bool bCheckFieldType)
        {
            string sSQLField;

            if ((bCheckFieldType))
            {
                var sFieldType = glGetDBValue(oClientInfo, "FieldType", "tsEntityPermissions",
                                               "EntityID=" + lEntityID + " AND FieldName=" + gsStr2Sql(sFieldName), 0, PublicEnums.wfEnumDataSources.wfDataSourceSystem);

                if ((sFieldType == 1))
                    sSQLField = "Convert(nvarchar," + sEntityTable + "." + sFieldName + ")";
                else
                    sSQLField = sEntityTable + "." + sFieldName;
            }
            else
                sSQLField = sEntityTable + "." + sFieldName;

            return sSQLField;
        }
        
        /// <summary>
        /// Builds the division condition from the permission items of the given users. An item
        /// value of -1 is replaced by the client's current division number, and -2 becomes 0 and
        /// adds an IS NULL alternative. For example, items 3, -1 and -2 with division 4 give the
        /// values 3;4;0, an IN list over them ORed with IS NULL.
        /// </summary>
        private static string msGetDivisionSubClause(ClientInfo oClientInfo, int lEntityID, string sEntityTable, string sTableName, string sFieldName, string sSQLField, string sUserClause2)
        {
            string sAusgabe;
            string sValues = "";
            bool bFirst = true;
            bool bMulti = false;
            bool bEmpty = false;
            // Divisionfelder mehrfachauswerten sowie Fälle mit leeren Feldern und ausgelesene Divisions bearbeiten

            var sDivClause = "EntityID=" + lEntityID + " AND FieldName=" + gsStr2Sql(sFieldName) + " AND (" + sUserClause2 + ")";
            var rsClauses = gfrsGetFastRecordsetCache(oClientInfo, "FieldValue", sTableName + "PermissionItems", sDivClause);
            while (!rsClauses.EOF)
            {
                int numero = rsClauses[0].lValue;
                if ((numero == -1))
                {
                    numero = oClientInfo.oClientProperties.lDivisionNr;
                }
                else if ((numero == -2))
                {
                    numero = 0;
                    bEmpty = true;
                }

                if (bFirst)
                {
                    bFirst = false;
                }
                else
                {
                    sValues = sValues + ";";
                    bMulti = true;
                }
                sValues = sValues + numero.ToString();
                rsClauses.MoveNext();
            }
            rsClauses.Close();
            // No items at all yields 1=2, which matches no records.
            if ((bIsNullOrEmpty(sValues)))
            {
                return "1=2";
            }
            else
            {
                if (bMulti)
                {
                    var sValueString = gsSeparetedIntStringToSQL(sValues, ";");
                    sAusgabe = sEntityTable + "." + sFieldName + " IN (" + sValueString + ")";
                }
                else
                {
                    // A single value uses a plain equality instead of an IN list.
                    sAusgabe = sEntityTable + "." + sFieldName + " = " + glCInt(sValues);
                }

                if ((bEmpty))
                {
                    sAusgabe = "(" + sAusgabe + " OR " + sEntityTable + "." + sFieldName + " IS NULL)";
                }

            }
            return sAusgabe;
        }
    }
}
