/*
 * Static helpers behind a permission-administration dialog. Each one reads values from the
 * DlgParams node of a request XML, builds SQL text by filling $n$ placeholders, and runs it
 * against the data source through DataMethods and DataMethods2. The add methods work the same way
 * for data, task, field, rule, division and financial-year permissions. They first decide whether
 * the initials name a user group (UserType -1) or a single user (0). If a matching row already
 * exists they stop; otherwise they insert a row with neutral rights. The Save...Config methods
 * then change the rights or compare values of an existing row, and every try block logs the
 * exception under its method name and rethrows it.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using static dorrador.Sys.Data.PublicEnums;
using static dorrador.Sys.Data.Extensions;
using static dorrador.Sys.Tools.DataTypeFunctions;
using static dorrador.Sys.Tools.StringFunctions;

namespace dorraDor.FrontendSystem.Permission
{
    /// <summary>
    /// Stateless container; every member is static and takes the caller's ClientInfo for database
    /// access and logging.
    /// </summary>
    public class DataPermissions
    {
        /// <summary>
        /// Builds a display label from the text after the first underscore of a permission name.
        /// Example: "Data_Customers" has its underscore at position 5 (InStr and Mid count from 1),
        /// so Mid from 6 yields "Customers". That entity's ItemDescription from tsEntities becomes
        /// the label, which then passes through Dictionary.gsTranslate.
        /// </summary>
        public static string gsGetEntityDesc(ClientInfo oClientInfo, string sPermissionName)
        {
            string sEntity = "";
            string sDescription = "";
            int lPos = 0;

            // InStr returns 0 when there is no underscore, so a name like "Customers" takes the
            // "undefiniert->" branch below, just as an empty name does.
            lPos = InStr(1, sPermissionName, "_");
            if (sPermissionName.bIsNullOrEmpty() || lPos < 1)
            {
                return "undefiniert->" + sPermissionName;
            }
            else
            {
                sEntity = Mid(sPermissionName, lPos + 1);
                sDescription = DataMethods.gsGetDBValue(oClientInfo, "ItemDescription", "tsEntities", "EntityName=" + sEntity.gs2Sql(), sEntity, wfEnumDataSources.wfDataSourceData);

                // "products", compared case-insensitively, always gets the fixed label "Artikel"
                // and skips the uniqueness check.
                if (sEntity.ToLower() == "products")
                {
                    sDescription = "Artikel";
                }
                else
                {
                    // When more than one tsEntities row carries the same ItemDescription, the
                    // entity name is appended to keep the labels apart. For example, a description
                    // "Kunde" shared by two entities becomes "Kunde_Customers".
                    if (DataMethods.glGetDBCount(oClientInfo, "tsEntities", "ItemDescription=" + DataTools.gsStr2Sql(sDescription), "*", wfEnumDataSources.wfDataSourceData) > 1)
                    {
                        sDescription = sDescription + "_" + sEntity;
                    }
                }

                // Translation runs after any suffix is added, so the lookup key includes the
                // "_Entity" part when one was appended.
                return Dictionary.gsTranslate(oClientInfo,sDescription);
            }
        }

        /// <summary>
        /// Grants a data permission to a user or user group for one division, reading cboUser,
        /// PermissionName and cboDivision from the dialog parameters. Returns 1 when an identical
        /// row already exists, 0 when the insert affected a row, and -1 otherwise.
        /// </summary>
        public static int gnAddDataPermUser(ClientInfo oClientInfo, XmlDocument oXML)
        {
            try
            {
                string sSql = "";
                XmlNode oNode = oXML.selectSingleNode("//Call/Params/DlgParams");
                string sUserIni = oNode.selectSingleNode("cboUser").text;
                string sPermName = oNode.selectSingleNode("PermissionName").text;
                string sDiv = oNode.selectSingleNode("cboDivision").text;
                string sType = "";

                // UserType is -1 when the initials match a row in tsUserGroups and 0 otherwise.
                // The same initials stored as a group and as a user therefore make distinct rows.
                if (DataMethods.gsGetDBValue(oClientInfo, "UserGroupInitials", "tsUserGroups", "UserGroupInitials=" + sUserIni.gs2Sql(), "", wfEnumDataSources.wfDataSourceData).bIsNotNullOrEmpty()) sType = "-1"; else sType = "0";

                // The duplicate check matches all four key columns, so a row for another division
                // or another UserType does not count as existing.
                if (DataMethods.gsGetDBValue(oClientInfo, "UserName", "tsSecDataPermissionUsers", "UserName=" + sUserIni.gs2Sql() + " AND UserType=" + sType .glCInt()+ " AND DivisionNr=" + sDiv.glCInt() + " AND PermissionName=" + sPermName.gs2Sql(), "", wfEnumDataSources.wfDataSourceData).bIsNotNullOrEmpty())
                {
                    return 1; //User-group already has permission
                }
                else
                {
                    // String values go through gs2Sql while division and type go in via glCInt,
                    // unquoted. No right columns are listed, so they take whatever the table
                    // supplies for a new row.
                    sSql = "INSERT tsSecDataPermissionUsers (PermissionName,DivisionNr,UserName,UserType) VALUES ($1$,$2$,$3$,$4$)";
                    sSql = Replace(sSql, "$1$", sPermName.gs2Sql(),bBinaryMode: true);
                    sSql = Replace(sSql, "$2$", sDiv.glCInt(), bBinaryMode: true);
                    sSql = Replace(sSql, "$3$", sUserIni.gs2Sql(), bBinaryMode: true);
                    sSql = Replace(sSql, "$4$", sType.glCInt(), bBinaryMode: true);
                    if (DataMethods2.glDBExecute(oClientInfo, sSql, wfEnumDataSources.wfDataSourceData) > 0)
                        return 0; // new user group permission sucessfully added
                    else
                        return -1;  //failed to add new user group permissions
                }
            }
            catch (Exception e)
            {
                // The method name and message are logged on separate lines; rethrowing lets the
                // caller still see the failure.
                oClientInfo.LogSysEvent("gnAddDataPermUser:" + vbCrLf() + e.Message);
                throw e;
            }
        }

        /// <summary>
        /// Grants a task permission with the same 1/0/-1 results as gnAddDataPermUser. For names
        /// containing "Entity_" or "WorkPlace_" it first writes a UserRight 0 row for each derived
        /// child permission, then inserts the requested permission itself.
        /// </summary>
        public static int gnAddTaskPermUser(ClientInfo oClientInfo, XmlDocument oXML)
        {
            try
            {
                string sSql = "";
                string sDelSQL = "";
                XmlNode oNode = oXML.selectSingleNode("//Call/Params/DlgParams");
                string sUserIni = oNode.selectSingleNode("cboUser").text;
                string sPermName = oNode.selectSingleNode("PermissionName").text;
                string sDiv = oNode.selectSingleNode("cboDivision").text;
                Recordset MethodDatas;
                string sType = "";

                if (DataMethods.gsGetDBValue(oClientInfo, "UserGroupInitials", "tsUserGroups", "UserGroupInitials=" + sUserIni.gs2Sql(), "", wfEnumDataSources.wfDataSourceData).bIsNotNullOrEmpty()) sType = "-1"; else sType = "0";

                // Only the requested permission is checked here; if it already exists, the method
                // returns before any child rows are written.
                if (DataMethods.gsGetDBValue(oClientInfo, "UserName", "tsSecTaskPermissionUsers", "UserName=" + sUserIni.gs2Sql() + " AND UserType=" + sType.glCInt() + " AND DivisionNr=" + sDiv.glCInt() + " AND PermissionName=" + sPermName.gs2Sql(), "", wfEnumDataSources.wfDataSourceData).bIsNotNullOrEmpty())
                {
                    return 1; //User-group already has permission
                }
                else
                {
                    // Mid from position 8 skips the seven characters of "Entity_". So
                    // "Entity_Orders" selects the methods of entity "Orders" and produces child
                    // names such as "EntityMethod_Orders_Print".
                    if (InStr(1, sPermName, "Entity_") > 0)
                    {
                        // The GROUP BY collapses repeated method rows, so each method contributes
                        // one sIndex.
                        string sSQLMethods = "SELECT ('EntityMethod'+'_'+EntityName+'_'+MethodName) as sIndex,MethodName,MethodIndex,MethodDesc as PermissionDesc "
                                             + " FROM tsEntityMethods "
                                             + " WHERE EntityName =" + Mid(sPermName, 8).gs2Sql()
                                             + " group by EntityName, MethodName,MethodIndex,MethodDesc";

                        MethodDatas = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQLMethods, wfEnumDataSources.wfDataSourceData);
                        while (MethodDatas.EOF == false)
                        {
                            // Deleting any existing row for this child before inserting keeps a
                            // single row per user, type, division and child. It also resets a
                            // previously configured right back to 0.
                            sDelSQL = "DELETE FROM tsSecTaskPermissionUsers WHERE UserName=" + sUserIni.gs2Sql() + " AND UserType=" + sType.glCInt() + " AND DivisionNr=" + sDiv.glCInt() + " AND PermissionName=" + MethodDatas.get_Fields("sIndex").sValue.gs2Sql();
                            DataMethods2.glDBExecute(oClientInfo, sDelSQL);

                            sSql = "INSERT tsSecTaskPermissionUsers (PermissionName,DivisionNr,UserName,UserType,UserRight) VALUES ($1$,$2$,$3$,$4$,$5$)";
                            sSql = Replace(sSql, "$1$", MethodDatas.get_Fields("sIndex").sValue.gs2Sql(),bBinaryMode: true);
                            sSql = Replace(sSql, "$2$", sDiv.glCInt(), bBinaryMode: true);
                            sSql = Replace(sSql, "$3$", sUserIni.gs2Sql(),bBinaryMode: true);
                            sSql = Replace(sSql, "$4$", sType.glCInt(), bBinaryMode: true);
                            // UserRight 0 is the value gbSaveTaskPermConfig writes for "NOTSET"
                            // and for unrecognised rights.
                            sSql = Replace(sSql, "$5$", "0",bBinaryMode: true);
                            DataMethods2.glDBExecute(oClientInfo, sSql, wfEnumDataSources.wfDataSourceData);

                            // Advancing the cursor is what ends the loop; the recordset is closed
                            // once EOF is reached.
                            MethodDatas.MoveNext();
                        }
                        MethodDatas.Close();
                    }
                    else if ((InStr(1, sPermName, "WorkPlace_") > 0))
                    {
                        string SqlClause1;
                        // Mid from 11 skips the ten characters of "WorkPlace_". Every tsMenuTree
                        // item whose ItemParent starts with the remainder becomes child
                        // "WorkPlace_"+ItemID, read in ItemIndex order. For example,
                        // "WorkPlace_Sales" matches the parents "Sales" and "Sales01".
                        SqlClause1 = "ItemParent LIKE " + (Mid(sPermName, 11) + "%").gs2Sql();

                        MethodDatas = DataMethods.grsGetDBRecordset(oClientInfo, "('WorkPlace_'+ItemID) as sIndex, ItemDescription as PermissionDesc",
                                                                                        "tsMenuTree", SqlClause1, "", "ItemIndex", nDataSource: wfEnumDataSources.wfDataSourceData);
                        while (MethodDatas.EOF == false)
                        {
                            sDelSQL = "DELETE FROM tsSecTaskPermissionUsers WHERE UserName=" + sUserIni.gs2Sql() + " AND UserType=" + sType.glCInt() + " AND DivisionNr=" + sDiv.glCInt() + " AND PermissionName=" + MethodDatas.get_Fields("sIndex").sValue.gs2Sql();
                            DataMethods2.glDBExecute(oClientInfo, sDelSQL);

                            sSql = "INSERT tsSecTaskPermissionUsers (PermissionName,DivisionNr,UserName,UserType,UserRight) VALUES ($1$,$2$,$3$,$4$,$5$)";
                            sSql = Replace(sSql, "$1$", MethodDatas.get_Fields("sIndex").sValue.gs2Sql(), bBinaryMode: true);
                            sSql = Replace(sSql, "$2$", sDiv.glCInt(), bBinaryMode: true);
                            sSql = Replace(sSql, "$3$", sUserIni.gs2Sql(), bBinaryMode: true);
                            sSql = Replace(sSql, "$4$", sType.glCInt(), bBinaryMode: true);
                            sSql = Replace(sSql, "$5$", "0", bBinaryMode: true);
                            DataMethods2.glDBExecute(oClientInfo, sSql, wfEnumDataSources.wfDataSourceData);

                            MethodDatas.MoveNext();
                        }
                        MethodDatas.Close();
                    }

                    // The requested permission row is inserted in every branch, after any child
                    // rows. The return value reflects only this insert, not the child statements
                    // above.
                    sSql = "INSERT tsSecTaskPermissionUsers (PermissionName,DivisionNr,UserName,UserType,UserRight) VALUES ($1$,$2$,$3$,$4$,$5$)";
                    sSql = Replace(sSql, "$1$", sPermName.gs2Sql(),bBinaryMode: true);
                    sSql = Replace(sSql, "$2$", sDiv.glCInt(), bBinaryMode: true);
                    sSql = Replace(sSql, "$3$", sUserIni.gs2Sql(),bBinaryMode: true);
                    sSql = Replace(sSql, "$4$", sType.glCInt(), bBinaryMode: true);
                    sSql = Replace(sSql, "$5$", "0",bBinaryMode: true);
                    
                    if (DataMethods2.glDBExecute(oClientInfo, sSql, wfEnumDataSources.wfDataSourceData) > 0)
                        return 0; // new user group permission sucessfully added
                    else
                        return -1;  //failed to add new user group permissions
                }
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("gnAddTaskPermUser:" + vbCrLf() + e.Message);
                throw e;
            }
        }

        /// <summary>
        /// Removes the child rows that gnAddTaskPermUser derives for an Entity_ or WorkPlace_
        /// permission, for the given user or group and division. Names without either marker fall
        /// through with nothing deleted, and no statement here deletes the row named
        /// sPermissionName itself. Returns true unless an exception is logged and rethrown.
        /// </summary>
        public static bool gbDelTaskPermUser(ClientInfo oClientInfo, string sUserInitials, string sPermissionName, string sDivisionNr)    // Deletes a Task-Permission for a user or user group
        {
            try
            {

                string sSql;
                Recordset MethodDatas;
                string sType = "";

                // This is the same group test as in the add methods, so the UserType used in the
                // deletes matches the one stored on insert.
                if (DataMethods.gsGetDBValue(oClientInfo, "UserGroupInitials", "tsUserGroups", "UserGroupInitials=" + sUserInitials.gs2Sql(), "", wfEnumDataSources.wfDataSourceData).bIsNotNullOrEmpty())
                    sType = "-1";
                else
                    sType = "0";

                if (InStr(1, sPermissionName, "Entity_") > 0)
                {

                    string sSQLMethods;
                    // Child names are rebuilt with the same query gnAddTaskPermUser uses. The two
                    // must stay identical for these deletes to find the rows that were inserted.
                    sSQLMethods = "SELECT ('EntityMethod'+'_'+EntityName+'_'+MethodName) as sIndex,MethodName,MethodIndex,MethodDesc as PermissionDesc "
                                   + " FROM tsEntityMethods "
                                   + " WHERE EntityName =" + Mid(sPermissionName, 8).gs2Sql()
                                   + " group by EntityName, MethodName,MethodIndex,MethodDesc";

                    MethodDatas = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQLMethods, wfEnumDataSources.wfDataSourceData);

                    while( MethodDatas.EOF == false)
                    {
                        sSql = "DELETE FROM tsSecTaskPermissionUsers WHERE UserName=" + sUserInitials.gs2Sql() + " AND UserType=" + sType.glCInt() + " AND DivisionNr=" + sDivisionNr.glCInt() + " AND PermissionName=" + MethodDatas.get_Fields("sIndex").sValue.gs2Sql();
                        DataMethods2.glDBExecute(oClientInfo, sSql);
                        MethodDatas.MoveNext();
                    }
                    
                    MethodDatas.Close();
                }
                else if (InStr(1, sPermissionName, "WorkPlace_") > 0)
                {

                    string sSqlClause;
                    // Same prefix rule as the add method: Mid from 11 drops "WorkPlace_", and LIKE
                    // with a trailing % matches every ItemParent that starts with the rest.
                    sSqlClause = "ItemParent LIKE " + (Mid(sPermissionName, 11) + "%").gs2Sql();

                    MethodDatas = DataMethods.grsGetDBRecordset(oClientInfo, "('WorkPlace_'+ItemID) as sIndex, ItemDescription as PermissionDesc",
                                                                "tsMenuTree", sSqlClause, "", "ItemIndex", nDataSource: wfEnumDataSources.wfDataSourceData);
                    
                    while(MethodDatas.EOF == false)
                    {
                        {
                            sSql = "DELETE FROM tsSecTaskPermissionUsers WHERE UserName=" + sUserInitials.gs2Sql() + " AND UserType=" + sType.glCInt() + " AND DivisionNr=" + sDivisionNr.glCInt() + " AND PermissionName=" + MethodDatas.get_Fields("sIndex").sValue.gs2Sql();
                            DataMethods2.glDBExecute(oClientInfo, sSql);
                        }
                        MethodDatas.MoveNext();
                    }
                    
                    MethodDatas.Close();

                }
                // Reaching this point means every delete ran without an exception; the affected
                // row counts are not checked.
                return true;
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("gbDelTaskPermUser:" + vbCrLf() + e.Message);
                throw e;
            }
        }

        /// <summary>
        /// Stores the security settings from the dialog in tsSecBaseData as name/value pairs. Each
        /// property is updated if its name already exists and inserted otherwise.
        /// </summary>
        public static bool gbSaveProperties(ClientInfo oClientInfo, XmlDocument oXML)
        {
            XmlNode oNode;
            string sSql;
            string sValue;
            // sProp and sField are parallel arrays: index i pairs a property name with the dialog
            // node its value is read from. For example, index 1 stores chkPermissionActive as
            // UsePermissions. Both arrays must keep the same length and order.
            string[] sProp = { "AdminUser", "UsePermissions", "UseAddInPermissions", "DefaultAllowed", "UseEntityPermissions", "UseListViewPrintPermissions", "UseSalesOrderPermissions", "UseBaseRegisterPermissions" };
            string[] sField = { "cboUser", "chkPermissionActive", "chkUseAddInPermissions", "cboDefaultAllowed", "chkUseEntityPermissions", "chkUseListViewPrintPermissions", "chkUseSalesOrderPermissions", "chkUseBaseRegisterPermissions" };
            int i;

            bool bResult = false;
           
            try
            {
                oNode = oXML.selectSingleNode("//Call/Params/DlgParams");

                // UBound returns the last index, 7 for eight entries, which is why the bound uses
                // <= to include it.
                for(i=0; i <= BasicFunctions.UBound(sProp); i++)
                {
                    // The raw node text is stored as given, quoted by gs2Sql, with no type
                    // conversion.
                    sValue = oNode.selectSingleNode(sField[i]).text;
                    if (DataMethods.gsGetDBValue(oClientInfo, "PropertyName", "tsSecBaseData", "PropertyName=" + sProp[i].gs2Sql(), "", wfEnumDataSources.wfDataSourceData).bIsNotNullOrEmpty())
                    {
                        sSql = "UPDATE tsSecBaseData SET PropertyValue=$1$ WHERE PropertyName=" + sProp[i].gs2Sql();
                        sSql = Replace(sSql, "$1$", sValue.gs2Sql(),bBinaryMode: true);

                        // bResult is overwritten on each pass, so the returned value is the
                        // outcome of the last property's statement only.
                        bResult = DataMethods2.glDBExecute(oClientInfo, sSql) > 0;
                    }
                    else
                    {
                        sSql = "INSERT tsSecBaseData (PropertyName,PropertyValue) VALUES ($1$,$2$)";
                        sSql = Replace(sSql, "$1$", sProp[i].gs2Sql(), bBinaryMode: true);
                        sSql = Replace(sSql, "$2$", sValue.gs2Sql(), bBinaryMode: true);
                        
                        bResult = DataMethods2.glDBExecute(oClientInfo, sSql) > 0;
                    }
                }
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("wfSysPermissionTools.gbSaveProperties:" + vbCrLf() + e.Message);
                throw e;

            }
            return bResult;
        }

        /// <summary>
        /// Grants a field permission. Unlike the data and task variants, it returns false both when
        /// the row already exists and when the insert fails, and true only when the insert affected
        /// a row.
        /// </summary>
        public static bool gbAddFieldPermUser(ClientInfo oClientInfo, XmlDocument oXML)
        {
            try
            {
                string sSql;
                XmlNode oNode = oXML.selectSingleNode("//Call/Params/DlgParams");
                string sUserIni = oNode.selectSingleNode("cboUser").text;
                string sPermName = oNode.selectSingleNode("PermissionName").text;
                string sDiv = oNode.selectSingleNode("cboDivision").text;
                string sType;

                if (DataMethods.gsGetDBValue(oClientInfo, "UserGroupInitials", "tsUserGroups", "UserGroupInitials=" + sUserIni.gs2Sql(), "", wfEnumDataSources.wfDataSourceData).bIsNotNullOrEmpty())
                    sType = "-1";
                else
                    sType = "0";

                if (DataMethods.gsGetDBValue(oClientInfo, "UserName", "tsSecFieldPermissionUsers", "UserName=" + sUserIni.gs2Sql() + " AND UserType=" + sType.glCInt() + " AND DivisionNr=" + sDiv.glCInt() + " AND PermissionName=" + sPermName.gs2Sql(),
                                                            "", wfEnumDataSources.wfDataSourceData).bIsNotNullOrEmpty())
                {
                    return false; //User-group already has permission
                }
                else
                {
                    // Only the key columns are written here. The UserRightRead, UserRightUpdate,
                    // UserRightInsert and UserRightDelete columns of this table are the ones
                    // gbSavePermConfig updates in FIELD mode.
                    sSql = "INSERT tsSecFieldPermissionUsers (PermissionName,DivisionNr,UserName,UserType) VALUES ($1$,$2$,$3$,$4$)";
                    sSql = Replace(sSql, "$1$", sPermName.gs2Sql(), bBinaryMode: true);
                    sSql = Replace(sSql, "$2$", sDiv.glCInt(), bBinaryMode: true);
                    sSql = Replace(sSql, "$3$", sUserIni.gs2Sql(), bBinaryMode: true);
                    sSql = Replace(sSql, "$4$", sType.glCInt(), bBinaryMode: true);
                    
                    return (DataMethods2.glDBExecute(oClientInfo, sSql, wfEnumDataSources.wfDataSourceData) > 0);
                }
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("gbAddFieldPermUser:" + vbCrLf() + e.Message);
                throw e;
            }
        }

        /// <summary>
        /// Grants a rule permission with neutral comparison settings: CompareType 0 and both
        /// compare values set to the text '0'. It returns false for an existing row or a failed
        /// insert, like gbAddFieldPermUser.
        /// </summary>
        public static bool gbAddRulePermUser(ClientInfo oClientInfo, XmlDocument oXML)
        {
            try
            {
                string sSql;
                XmlNode oNode = oXML.selectSingleNode("//Call/Params/DlgParams");
                string sUserIni = oNode.selectSingleNode("cboUser").text;
                string sPermName = oNode.selectSingleNode("PermissionName").text;
                string sDiv = oNode.selectSingleNode("cboDivision").text;
                string sType;

                if (DataMethods.gsGetDBValue(oClientInfo, "UserGroupInitials", "tsUserGroups", "UserGroupInitials=" + sUserIni.gs2Sql(), "", wfEnumDataSources.wfDataSourceData).bIsNotNullOrEmpty()) sType = "-1"; else sType = "0";

                if (DataMethods.gsGetDBValue(oClientInfo, "UserName", "tsSecRulePermissionUsers", "UserName=" + sUserIni.gs2Sql() + " AND UserType=" + sType.glCInt() + " AND DivisionNr=" + sDiv.glCInt() + " AND PermissionName=" + sPermName.gs2Sql(),
                                                        "", wfEnumDataSources.wfDataSourceData).bIsNotNullOrEmpty())
                {
                    return false; //User-group already has permission
                }
                else
                {
                    sSql = "INSERT tsSecRulePermissionUsers (PermissionName,DivisionNr,UserName,UserType,CompareType,CompareValue,CompareValue2) VALUES ($1$,$2$,$3$,$4$,$5$,$6$,$7$)";
                    sSql = Replace(sSql, "$1$", sPermName.gs2Sql(), bBinaryMode: true);
                    sSql = Replace(sSql, "$2$", sDiv.glCInt(), bBinaryMode: true);
                    sSql = Replace(sSql, "$3$", sUserIni.gs2Sql(), bBinaryMode: true);
                    sSql = Replace(sSql, "$4$", sType.glCInt(), bBinaryMode: true);
                    sSql = Replace(sSql, "$5$", "0", bBinaryMode: true);
                    // Both compare values are written as quoted text, while CompareType is written
                    // unquoted.
                    sSql = Replace(sSql, "$6$", "'" + "0" + "'", bBinaryMode: true);
                    sSql = Replace(sSql, "$7$", "'" + "0" + "'", bBinaryMode: true);
                    
                    return (DataMethods2.glDBExecute(oClientInfo, sSql, wfEnumDataSources.wfDataSourceData) > 0);
                }
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("gbAddRulePermUser:" + vbCrLf() + e.Message);
                throw e;
            }
        }

        /// <summary>
        /// Grants a division permission. Here PermissionName carries the division number itself and
        /// no cboDivision is read, so "3" becomes DivisionNr 3. The new row starts with UserRight
        /// 0, the NOTSET value used by gbSaveDivPermConfig.
        /// </summary>
        public static bool gbAddDivPermUser(ClientInfo oClientInfo, XmlDocument oXML)
        {
            try
            {
                string sSql;
                XmlNode oNode = oXML.selectSingleNode("//Call/Params/DlgParams");
                string sUserIni = oNode.selectSingleNode("cboUser").text;
                string sPermName = oNode.selectSingleNode("PermissionName").text;
                string sTmp = sPermName;
                string sType = "";

                if (DataMethods.gsGetDBValue(oClientInfo, "UserGroupInitials", "tsUserGroups", "UserGroupInitials=" + sUserIni.gs2Sql(), "", wfEnumDataSources.wfDataSourceData).bIsNotNullOrEmpty())
                    sType = "-1";
                else
                    sType = "0";

                // The duplicate check has no permission name, so there is at most one row per
                // user, type and division.
                if (DataMethods.gsGetDBValue(oClientInfo, "UserName", "tsSecDivisionPermissionUsers", "UserName=" + sUserIni.gs2Sql() + " AND UserType=" + sType.glCInt() + " AND DivisionNr=" + sTmp.glCInt(), "", 
                                                wfEnumDataSources.wfDataSourceData).bIsNotNullOrEmpty())
                {
                    return false; //User-group already has permission
                }
                else
                {
                    sSql = "INSERT tsSecDivisionPermissionUsers (DivisionNr,UserName,UserType,UserRight) VALUES ($1$,$2$,$3$,$4$)";
                    sSql = Replace(sSql, "$1$", sTmp.glCInt(), bBinaryMode: true);
                    sSql = Replace(sSql, "$2$", sUserIni.gs2Sql(), bBinaryMode: true);
                    sSql = Replace(sSql, "$3$", sType.glCInt(), bBinaryMode: true);
                    sSql = Replace(sSql, "$4$", "0", bBinaryMode: true);
                    
                    return (DataMethods2.glDBExecute(oClientInfo, sSql, wfEnumDataSources.wfDataSourceData) > 0);
                }
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("gbAddDivPermUser:" + vbCrLf() + e.Message);
                throw e;
            }
        }

        /// <summary>
        /// Grants a financial-year permission. PermissionName holds the year number, which is
        /// stored through glCInt as FinancialYear. There is one row per user, type and year,
        /// starting with UserRight 0.
        /// </summary>
        public static bool gbAddYearPermUser(ClientInfo oClientInfo, XmlDocument oXML)
        {
            try
            {
                string sSql;
                XmlNode oNode = oXML.selectSingleNode("//Call/Params/DlgParams");
                string sUserIni = oNode.selectSingleNode("cboUser").text;
                string sPermName = oNode.selectSingleNode("PermissionName").text;
                string sTmp = sPermName;
                string sType = "";

                if (DataMethods.gsGetDBValue(oClientInfo, "UserGroupInitials", "tsUserGroups", "UserGroupInitials=" + sUserIni.gs2Sql(), "", wfEnumDataSources.wfDataSourceData).bIsNotNullOrEmpty()) sType = "-1"; else sType = "0";

                if (DataMethods.gsGetDBValue(oClientInfo, "UserName", "tsSecYearPermissionUsers", "UserName=" + sUserIni.gs2Sql() + " AND UserType=" + sType.glCInt() + " AND FinancialYear=" + sTmp.glCInt(), "", 
                                            wfEnumDataSources.wfDataSourceData).bIsNotNullOrEmpty())
                {
                    return false; //User-group already has permission
                }
                else
                {
                    sSql = "INSERT tsSecYearPermissionUsers (FinancialYear,UserName,UserType,UserRight) VALUES ($1$,$2$,$3$,$4$)";
                    sSql = Replace(sSql, "$1$", sTmp.glCInt(), bBinaryMode: true);
                    sSql = Replace(sSql, "$2$", sUserIni.gs2Sql(), bBinaryMode: true);
                    sSql = Replace(sSql, "$3$", sType.glCInt(), bBinaryMode: true);
                    sSql = Replace(sSql, "$4$", "0",bBinaryMode: true);

                    return (DataMethods2.glDBExecute(oClientInfo, sSql, wfEnumDataSources.wfDataSourceData) > 0);
                }
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("gbAddYearPermUser:" + vbCrLf() + e.Message);
                throw e;
            }
        }

        /// <summary>
        /// Toggles one of the four right columns of an existing data or field permission row from a
        /// checkbox value. sMode "DATA" or "FIELD", compared case-insensitively, picks the table,
        /// and Right picks the column.
        /// </summary>
        public static bool gbSavePermConfig(ClientInfo oClientInfo, XmlDocument oXML, string sMode)
        {
            XmlNode oNode;
            string sSql, sRight, sStatus, sUserName, sPermName, sDivNr;
            string sTableName = "";
            try
            {
                oNode = oXML.selectSingleNode("//Call/Params/DlgParams");
                sRight = oNode.selectSingleNode("Right").text;

                sUserName = oNode.selectSingleNode("UserName").text;
                sPermName = oNode.selectSingleNode("PermissionName").text;
                sDivNr = oNode.selectSingleNode("DivisionNr").text;
                // The checkbox node name is built from the right and the user. For example, Right
                // "Read" with UserName "MBE" reads "chkRead_MBE"; text "-1" stores 1, and anything
                // else stores 0.
                sStatus = BasicFunctions.IIf(oNode.selectSingleNode("chk" + sRight + "_" + sUserName).text == "-1", "1", "0");

                switch (UCase(sMode))
                {
                    case "DATA":
                        sTableName = "tsSecDataPermissionUsers";
                        break;
                    case "FIELD":
                        sTableName = "tsSecFieldPermissionUsers";
                        break;
                }

                // The placeholders $2$ to $4$ are not used. The filter keys on permission,
                // division and user name but not UserType, so a user and a group with the same
                // initials are updated together.
                sSql = "UPDATE " + sTableName + " SET $1$  WHERE PermissionName=$5$ AND DivisionNr=$6$ AND UserName=$7$";

                // Right is matched case-sensitively here ("Read", "Update", "Insert", "Delete"),
                // unlike sMode, which is upper-cased first.
                switch (sRight)
                {
                    case "Read":
                        sSql = Replace(sSql, "$1$", "UserRightRead=" + sStatus.glCInt(), bBinaryMode: true);
                        break;
                    case "Update":
                        sSql = Replace(sSql, "$1$", "UserRightUpdate=" + sStatus.glCInt(), bBinaryMode: true);
                        break;
                    case "Insert":
                        sSql = Replace(sSql, "$1$", "UserRightInsert=" + sStatus.glCInt(), bBinaryMode: true);
                        break;
                    case "Delete":
                        sSql = Replace(sSql, "$1$", "UserRightDelete=" + sStatus.glCInt(), bBinaryMode: true);
                        break;
                }

                sSql = Replace(sSql, "$5$", sPermName.gs2Sql(), bBinaryMode: true);
                sSql = Replace(sSql, "$6$", sDivNr.glCInt(), bBinaryMode: true);
                sSql = Replace(sSql, "$7$", sUserName.gs2Sql(), bBinaryMode: true);
                
                return (DataMethods2.glDBExecute(oClientInfo, sSql, wfEnumDataSources.wfDataSourceData) > 0);

            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("gbSavePermConfig:" + vbCrLf() + e.Message);
                throw e;
            }
        }

        /// <summary>
        /// Sets the access level of a division permission: NOTSET 0, ALL 1, FORBIDDEN 2 and
        /// READONLY 3, matched case-insensitively. The row is found by DivisionNr and UserName
        /// only; the division number comes from the DivisionNr node.
        /// </summary>
        public static bool gbSaveDivPermConfig(ClientInfo oClientInfo, XmlDocument oXML)
        {
            try
            {
                string sSql;
                XmlNode oNode = oXML.selectSingleNode("//Call/Params/DlgParams");
                string sRight = oNode.selectSingleNode("Right").text;

                string sUserName = oNode.selectSingleNode("UserName").text;
                string sPermName = oNode.selectSingleNode("PermissionName").text;
                string sDivNr = oNode.selectSingleNode("DivisionNr").text;

                string sTableName = "tsSecDivisionPermissionUsers";

                sSql = "UPDATE " + sTableName + " SET UserRight=$1$  WHERE DivisionNr=$2$ AND UserName=$3$";

                switch (UCase(sRight))
                {
                    case "NOTSET":
                        sSql = Replace(sSql, "$1$", "0", bBinaryMode: true);
                        break;
                    case "ALL":
                        sSql = Replace(sSql, "$1$", "1", bBinaryMode: true);
                        break;
                    case "FORBIDDEN":
                        sSql = Replace(sSql, "$1$", "2", bBinaryMode: true);
                        break;
                    case "READONLY":
                        sSql = Replace(sSql, "$1$", "3", bBinaryMode: true);
                        break;
                }

                sSql = Replace(sSql, "$2$", sDivNr.glCInt(), bBinaryMode: true);
                sSql = Replace(sSql, "$3$", sUserName.gs2Sql(), bBinaryMode: true);

                return (DataMethods2.glDBExecute(oClientInfo, sSql, wfEnumDataSources.wfDataSourceData) > 0);

            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("gbSaveDivPermConfig:" + vbCrLf() + e.Message);
                throw e;
            }
        }


        /// <summary>
        /// Sets UserRight on a task permission. For Entity_ and WorkPlace_ names the same statement
        /// also updates the derived child rows, so the parent and its children receive one value
        /// together.
        /// </summary>
        public static bool gbSaveTaskPermConfig(ClientInfo oClientInfo, XmlDocument oXML)
        {
            try
            {
                string sSql;
                XmlNode oNode = oXML.selectSingleNode("//Call/Params/DlgParams");
                string sRight = oNode.selectSingleNode("Right").text;

                string sUserName = oNode.selectSingleNode("UserName").text;
                string sPermName = oNode.selectSingleNode("PermissionName").text;
                string sDivNr = oNode.selectSingleNode("DivisionNr").text;

                const string sTableName = "tsSecTaskPermissionUsers";

                // "Entity_Orders" becomes the pattern "EntityMethod_Orders%", which reaches the
                // method rows gnAddTaskPermUser writes. For workplaces the pattern is the name
                // plus "_%", for example "WorkPlace_Sales_%". In LIKE each underscore matches any
                // single character, so that pattern reaches every name extending the parent by at
                // least one character.
                if (InStr(1, sPermName, "Entity_") > 0)
                    sSql = "UPDATE " + sTableName + "  SET UserRight=$1$  WHERE DivisionNr=$2$  AND UserName=$3$ AND (PermissionName=$4$ OR PermissionName LIKE " + (Replace(sPermName, "Entity_", "EntityMethod_", bBinaryMode: true) + "%").gs2Sql() + " )";
                else if (InStr(1, sPermName, "WorkPlace_") > 0)
                    sSql = "UPDATE " + sTableName + "  SET UserRight=$1$  WHERE DivisionNr=$2$  AND UserName=$3$ AND (PermissionName=$4$ OR PermissionName LIKE " + (sPermName + "_%").gs2Sql() + ")";
                else
                    sSql = "UPDATE " + sTableName + "  SET UserRight=$1$  WHERE DivisionNr=$2$  AND UserName=$3$ AND PermissionName=$4$";

                // NOTSET and any unrecognised right store 0, OK stores 1 and FORBIDDEN stores 2.
                switch (UCase(sRight))
                {
                    case "NOTSET":
                        sSql = Replace(sSql, "$1$", "0", bBinaryMode: true);
                        break;
                    case "OK":
                        sSql = Replace(sSql, "$1$", 1, bBinaryMode: true);
                        break;
                    case "FORBIDDEN":
                        sSql = Replace(sSql, "$1$", 2, bBinaryMode: true);
                        break;
                    default:
                        sSql = Replace(sSql, "$1$", 0, bBinaryMode: true);
                        break;
                }

                sSql = Replace(sSql, "$2$", sDivNr.glCInt(), bBinaryMode: true);
                sSql = Replace(sSql, "$3$", sUserName.gs2Sql(), bBinaryMode: true);
                sSql = Replace(sSql, "$4$", sPermName.gs2Sql(), bBinaryMode: true);

                return DataMethods2.glDBExecute(oClientInfo, sSql, wfEnumDataSources.wfDataSourceData) > 0;

            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("gbSaveTaskPermConfig:" + vbCrLf() + e.Message);
                throw e;
            }
        }

        /// <summary>
        /// Updates one comparison setting of a rule permission row. ChangedObject picks both the
        /// column and the source node: COMPVAL fills CompareValue and COMPVAL2 fills CompareValue2,
        /// each from a "txt" node. COMPTYPE fills CompareType from a "cbo" node.
        /// </summary>
        public static bool gbSaveRulePermConfig(ClientInfo oClientInfo, XmlDocument oXML)
        {
            XmlNode oNode;
            string sSql, sTableName, sChangedObject, sUserName, sPermName, sDivNr;
            string sStatus = "";

            try
            {
                oNode = oXML.selectSingleNode("//Call/Params/DlgParams");
                sChangedObject = oNode.selectSingleNode("ChangedObject").text;

                sUserName = oNode.selectSingleNode("UserName").text;
                sPermName = oNode.selectSingleNode("PermissionName").text;
                sDivNr = oNode.selectSingleNode("DivisionNr").text;
                
                sTableName = "tsSecRulePermissionUsers";

                sSql = "UPDATE " + sTableName + " SET $1$=$5$  WHERE DivisionNr=$2$  AND UserName=$3$ AND PermissionName=$4$";

                switch (UCase(sChangedObject))
                {
                    case "COMPVAL":
                        // The node name uses ChangedObject exactly as sent, not upper-cased, so
                        // its spelling must match the dialog's control name, for example
                        // "txtCompVal_MBE".
                        sStatus = oNode.selectSingleNode("txt" + sChangedObject + "_" + sUserName).text;
                        sSql = Replace(sSql, "$1$", "CompareValue", bBinaryMode: true);
                        break;
                    case "COMPVAL2":
                        sStatus = oNode.selectSingleNode("txt" + sChangedObject + "_" + sUserName).text;
                        sSql = Replace(sSql, "$1$", "CompareValue2", bBinaryMode: true);
                        break;
                    case "COMPTYPE":
                        sStatus = oNode.selectSingleNode("cbo" + sChangedObject + "_" + sUserName).text;
                        sSql = Replace(sSql, "$1$", "CompareType", bBinaryMode: true);
                        break;
                }

                sSql = Replace(sSql, "$2$", sDivNr.glCInt(), bBinaryMode: true);
                sSql = Replace(sSql, "$3$", sUserName.gs2Sql(), bBinaryMode: true);
                sSql = Replace(sSql, "$4$", sPermName.gs2Sql(), bBinaryMode: true);
                // All three columns receive the value quoted by gs2Sql, including CompareType.
                sSql = Replace(sSql, "$5$", sStatus.gs2Sql(), bBinaryMode: true);

                return DataMethods2.glDBExecute(oClientInfo, sSql, wfEnumDataSources.wfDataSourceData) > 0;

            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("gbSaveRulePermConfig:" + vbCrLf() + e.Message);
                throw e;
            }
        }

        /// <summary>
        /// Sets UserRight on a financial-year permission with the same mapping as divisions: NOTSET
        /// 0, ALL 1, FORBIDDEN 2, READONLY 3, matched case-insensitively.
        /// </summary>
        public static bool gbSaveYearPermConfig(ClientInfo oClientInfo, XmlDocument oXML)
        {
            try
            {
                string sSql;
                XmlNode oNode = oXML.selectSingleNode("//Call/Params/DlgParams");
                string sRight = oNode.selectSingleNode("Right").text;

                string sUserName = oNode.selectSingleNode("UserName").text;
                string sPermName = oNode.selectSingleNode("PermissionName").text;

                const string sTableName = "tsSecYearPermissionUsers";

                sSql = "UPDATE " + sTableName + " SET UserRight=$1$  WHERE FinancialYear=$2$ AND UserName=$3$";

                switch (UCase(sRight))
                {
                    case "NOTSET":
                        sSql = Replace(sSql, "$1$", 0, bBinaryMode: true);
                        break;
                    case "ALL":
                        sSql = Replace(sSql, "$1$", 1, bBinaryMode: true);
                        break;
                    case "FORBIDDEN":
                        sSql = Replace(sSql, "$1$", 2, bBinaryMode: true);
                        break;
                    case "READONLY":
                        sSql = Replace(sSql, "$1$", 3, bBinaryMode: true);
                        break;
                }

                // The year comes from the PermissionName node, the same field gbAddYearPermUser
                // stores as FinancialYear.
                sSql = Replace(sSql, "$2$", sPermName.glCInt(), bBinaryMode: true);
                sSql = Replace(sSql, "$3$", sUserName.gs2Sql(), bBinaryMode: true);

                return DataMethods2.glDBExecute(oClientInfo, sSql, wfEnumDataSources.wfDataSourceData) > 0;
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("gbSaveYearPermConfig:" + vbCrLf() + e.Message);
                throw e;
            }
        }
    }
}
