/*
 * Manages the per-attribute columns of tdAttributeValues and their definitions in tdAttributes. It
 * creates, retypes and drops an Attr_<name> column, reads and writes single values, and builds a
 * search clause from a search-mask XML node. Every entry point first normalizes the attribute name
 * with gsGetAttributeName, so each one produces the same Attr_<normalized> column name.
 * gbCreateAttributeField hands over to gbChangeAttributeFieldType when the column already exists,
 * and both take the SQL column type from msGetSQLDataType. gbSetAttributeValue reads type and
 * length from tdAttributes, raises a cancellable before event, writes the value, logs the change
 * and raises an after event.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Base.Updates.General;

namespace dorrador.BusinessTasks.Base.Attributes
{
    /// <summary>
    /// Holds no state; every member is static and works directly on the database through the
    /// ClientInfo passed in, reporting most failures through oClientInfo.oErrors together with a
    /// false return.
    /// </summary>
    public class AttributeFields
    {
        /// <summary>
        /// Legt neues Attributfeld in der Datenbank und im System an
        /// </summary>
        /// <param name="oClientInfo">Client-Info-Klasse</param>
        /// <param name="sAttribute">Attributname</param>
        /// <param name="lType">Attributtyp</param>
        /// <param name="lFieldLen">Feldlänge (Text)</param>
        /// <returns>True wenn erfolgreich</returns>
        public static bool gbCreateAttributeField(ClientInfo oClientInfo, string sAttribute, int lType, int lFieldLen)
        {
            // Null or empty names are rejected with a translated error before any database access.
            if (sAttribute.bIsNullOrEmpty())
            {
                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Ungültiger Name angegeben"), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }

            // Normalization comes before the column name is built. For example "Order No." first
            // becomes "Order_No." and then, with the dot removed, "Order_No", giving column
            // Attr_Order_No.
            sAttribute = gsGetAttributeName(sAttribute);
            string sSQL;
            string sField = "Attr_" + sAttribute;

            // Types 0, 5 and 6 become nvarchar(lFieldLen) in msGetSQLDataType, so a length of 0 or
            // above 255 is refused here; every other type ignores lFieldLen in this check.
            if (lType == 0 || lType == 5 || lType == 6)
            {
                if (lFieldLen == 0 || lFieldLen > 255)
                {
                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Ungültige Feldlänge angegeben"), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }
            }

            bool bFieldExists = true;
            // If the column is already present, the request turns into a column-only type change
            // (bDefinition false, bDatabase true), so creating an existing attribute converts its
            // data instead of failing on a duplicate ADD.
            bFieldExists = mbFieldExists(oClientInfo, sField);

            if (bFieldExists)
                return gbChangeAttributeFieldType(oClientInfo, sAttribute, lType, lFieldLen, false, true);

            // The column is added as nullable with the type from msGetSQLDataType; for example
            // type 2 gives "ALTER TABLE tdAttributeValues  ADD Attr_X decimal(19,4) NULL ".
            sSQL = "ALTER TABLE tdAttributeValues " +
                   " ADD " + sField + msGetSQLDataType(lType, lFieldLen);

            try
            {
                DataMethods2.glDBExecute(oClientInfo, sSQL);
            }
            catch (Exception ex)
            {
                // The exception is recorded in the client's error list and the caller only sees
                // false.
                oClientInfo.oErrors.bAddErrObj(ex);
                return false;
            }
            return true;

        }

        /// <summary>
        /// Feldtyp des genannten Feldes ändern
        /// </summary>
        /// <param name="oClientInfo">Client-Info-Klasse</param>
        /// <param name="sAttribute">Attributname</param>
        /// <param name="lType">Attributtyp</param>
        /// <param name="lFieldLen">Feldlänge</param>
        /// <param name="bDefinition">Soll auch Systemdefinition geändert werden?</param>
        /// <param name="bDatabase">Soll auch DB-Feld geändert werden?</param>
        public static bool gbChangeAttributeFieldType(ClientInfo oClientInfo,
                                                             string sAttribute,
                                                             int lType,
                                                             int lFieldLen,
                                                             bool bDefinition,
                                                             bool bDatabase)
        {
            // The same name check as in creation; normalization follows, so callers may pass
            // either the raw or the normalized name.
            if (sAttribute.bIsNullOrEmpty())
            {
                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Ungültiger Name angegeben"), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }

            sAttribute = gsGetAttributeName(sAttribute);
            string sSQL;
            string sField = "Attr_" + sAttribute;
            DataTypeFunctions.wfEnumDataTypes lType1;
            int lSize1;
            Recordset rs1;

            // When bDatabase is false the column is left untouched and only the tdAttributes
            // definition may change, depending on bDefinition.
            if (bDatabase)
            {

                try
                {
                    // The where clause 1=2 returns no rows, so the recordset only supplies the
                    // column metadata (type, size, memo flag). If the column does not exist the
                    // query throws, and the call reports the not-found message.
                    rs1 = DataMethods.grsGetDBRecordset(oClientInfo, sField, "tdAttributeValues", "1=2", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                }
                catch
                {
                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Das angegebene Feld wurde nicht gefunden"), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }

                // The original type and size are captured here and drive every branch below, even
                // after the memo conversion has changed the column.
                lType1 = rs1[0].Type;
                lSize1 = rs1[0].Size;

                // A memo column going to any non-date type is first converted to nvarchar(max), so
                // its values are kept for the cleanup below. A failed ALTER returns false.
                if (rs1[0].IsMemo
                    && lType != 3)
                {
                    sSQL = "ALTER TABLE tdAttributeValues " +
                           " ALTER COLUMN " + sField + " nvarchar(max) NULL";

                    try
                    {
                        DataMethods2.glDBExecute(oClientInfo, sSQL);
                    }
                    catch (Exception ex)
                    {
                        oClientInfo.oErrors.bAddErrObj(ex);
                        return false;
                    }
                }

                rs1.Close();

                // Each case first truncates, converts or clears existing values so that they fit
                // the target type, then falls through to the common ALTER after the switch. An
                // unknown type returns false before that ALTER, although a memo conversion above
                // may already have run.
                switch (lType)
                {
                    case 0:
                    case 5:
                    case 6:

                        // The length check is repeated here because this method can be called
                        // directly, not only from creation.
                        if (lFieldLen == 0 || lFieldLen > 255)
                        {
                            oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Ungültige Feldlänge angegeben"), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                            return false;
                        }

                        // Values are shortened to the new length before the column shrinks: wide
                        // string columns (size above 255) with CAST, all others with LEFT. For
                        // example, lFieldLen 50 on an nvarchar(max) column gives "Attr_X=
                        // CAST(Attr_X AS nvarchar(50))".
                        if (lType1 == DataTypeFunctions.wfEnumDataTypes.wfSTR && lSize1 > 255)
                            sSQL = sField + "= CAST(" + sField + " AS nvarchar(" + lFieldLen + "))";
                        else
                            sSQL = sField + "= LEFT(" + sField + "," + lFieldLen + ")";

                        // Only non-null rows are updated, so NULLs stay NULL.
                        DataMethods2.glDBUpdate(oClientInfo, "tdAttributeValues", sSQL, sField + " IS NOT NULL");
                        break;

                    case 1:
                    case 4:

                        // Targets 1 and 4 end up as int. Columns that are already currency or
                        // integer skip the text cleanup and go straight to rounding.
                        if (lType1 != DataTypeFunctions.wfEnumDataTypes.wfCUR
                            && lType1 != DataTypeFunctions.wfEnumDataTypes.wfINT)
                        {
                            // A string column wider than 255 is first cut to 255 characters in its
                            // data and then in its type, before non-numeric values are cleared.
                            if (lType1 == DataTypeFunctions.wfEnumDataTypes.wfSTR && lSize1 > 255)
                            {
                                sSQL = sField + "= CAST(" + sField + " AS nvarchar(255))";
                                DataMethods2.glDBUpdate(oClientInfo, "tdAttributeValues", sSQL, sField + " IS NOT NULL");

                                sSQL = "ALTER TABLE tdAttributeValues " +
                                       " ALTER COLUMN " + sField + " nvarchar(255) NULL";

                                try
                                {
                                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                                }
                                catch (Exception ex)
                                {
                                    oClientInfo.oErrors.bAddErrObj(ex);
                                    return false;
                                }
                            }

                            // Any value that ISNUMERIC rejects becomes NULL; for example "abc" is
                            // cleared while "12.7" is kept.
                            DataMethods2.glDBUpdate(oClientInfo, "tdAttributeValues", sField + "=NULL", "ISNUMERIC(" + sField + ")=0");
                        }

                        // FLOOR removes fractions so the values fit the int column, for example
                        // 12.7 becomes 12 and -1.5 becomes -2.
                        DataMethods2.glDBUpdate(oClientInfo, "tdAttributeValues", sField + "=FLOOR(" + sField + ")", sField + " IS NOT NULL");

                        // For type 4 every non-zero value becomes -1, so only -1, 0 and NULL
                        // remain; for example 1 and 5 both turn into -1.
                        if (lType == 4)
                            DataMethods2.glDBUpdate(oClientInfo, "tdAttributeValues", sField + "= -1", sField + " IS NOT NULL AND " + sField + "<>0");

                        break;

                    case 2:

                        // Target 2 is decimal(19,4), so fractions are kept and no FLOOR is
                        // applied; only non-currency columns go through the narrowing and the
                        // non-numeric cleanup.
                        if (lType1 != DataTypeFunctions.wfEnumDataTypes.wfCUR)
                        {
                            if (lType1 == DataTypeFunctions.wfEnumDataTypes.wfSTR && lSize1 > 255)
                            {
                                sSQL = sField + "= CAST(" + sField + " AS nvarchar(255))";
                                DataMethods2.glDBUpdate(oClientInfo, "tdAttributeValues", sSQL, sField + " IS NOT NULL");

                                sSQL = "ALTER TABLE tdAttributeValues " +
                                       " ALTER COLUMN " + sField + " nvarchar(255) NULL";

                                try
                                {
                                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                                }
                                catch (Exception ex)
                                {
                                    oClientInfo.oErrors.bAddErrObj(ex);
                                    return false;
                                }
                            }

                            DataMethods2.glDBUpdate(oClientInfo, "tdAttributeValues", sField + "=NULL", "ISNUMERIC(" + sField + ")=0");
                        }

                        break;

                    case 3:

                        // Every source column is first turned into nvarchar(255), whatever its
                        // current type, and then each value that ISDATE rejects becomes NULL
                        // before the datetime ALTER.
                        sSQL = "ALTER TABLE tdAttributeValues " +
                               " ALTER COLUMN " + sField + " nvarchar(255) NULL";

                        try
                        {
                            DataMethods2.glDBExecute(oClientInfo, sSQL);
                        }
                        catch (Exception ex)
                        {
                            oClientInfo.oErrors.bAddErrObj(ex);
                            return false;
                        }

                        DataMethods2.glDBUpdate(oClientInfo, "tdAttributeValues", sField + "=NULL", "ISDATE(" + sField + ")=0");
                        break;

                    case 7:
                    case 8:
                    case 10:


                        // Targets 7, 8 and 10 are widened to nvarchar(max) with no data cleanup;
                        // the common ALTER below applies the same type again.
                        sSQL = "ALTER TABLE tdAttributeValues " +
                               " ALTER COLUMN " + sField + " nvarchar(max) NULL";

                        try
                        {
                            DataMethods2.glDBExecute(oClientInfo, sSQL);
                        }
                        catch (Exception ex)
                        {
                            oClientInfo.oErrors.bAddErrObj(ex);
                            return false;
                        }

                        break;

                    case 9:

                        // Type 9 is only allowed while the column holds no non-null value at all;
                        // otherwise the change is refused with a translated message and nothing is
                        // altered.
                        if (DataMethods.gbDBExists(oClientInfo, sField, "tdAttributeValues", sField + " IS NOT NULL",
                            PublicEnums.wfEnumDataSources.wfDataSourceData))
                        {
                            oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Das Kennzeichen kann nicht auf den Typ Verweis geändert werden, da es bereits Werte enthält. Bitte legen Sie ein neues Kennzeichen an."), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                            return false;
                        }

                        break;

                    default:
                        return false;
                }

                // Final step for all accepted cases: the column takes its target type once the
                // data has been adjusted above.
                sSQL = "ALTER TABLE tdAttributeValues  ALTER COLUMN " + sField + msGetSQLDataType(lType, lFieldLen);

                try
                {
                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                }
                catch (Exception ex)
                {
                    oClientInfo.oErrors.bAddErrObj(ex);
                    return false;
                }

            }

            if (bDefinition)
            {
                // FieldLength is stored for every type, including those whose column type ignores
                // it.
                sSQL = "AttributeType=" + lType + ", FieldLength=" + lFieldLen.ToString();
                DataMethods2.glDBUpdate(oClientInfo, "tdAttributes", sSQL, "AttributeName=" + DataTools.gsStr2Sql(sAttribute));
            }

            return true;
        }

        /// <summary>
        /// Löscht Attribut
        /// </summary>
        /// <param name="oClientInfo">Client-Info-Klasse</param>
        /// <param name="sAttribute">Attribut, das gelöscht werden soll</param>
        /// <param name="bDefinition">Soll auch Systemdefinition gelöscht werden?</param>
        /// <param name="bDatabase">Soll auch DB-Feld gelöscht werden?</param>
        public static bool gbDeleteAttributeField(ClientInfo oClientInfo,
                                                    string sAttribute,
                                                    bool bDefinition,
                                                    bool bDatabase)
        {

            // Unlike creation and type change, an empty name returns false without adding an
            // error.
            if (sAttribute.bIsNullOrEmpty()) return false;

            sAttribute = gsGetAttributeName(sAttribute);

            string sSQL;

            if (bDefinition)
            {
                // Definition rows are deleted in a fixed order: lists, then targets, then
                // tdAttributes itself, all matched on the normalized name.
                sSQL = "AttributeName=" + DataTools.gsStr2Sql(sAttribute);
                DataMethods2.glDBDelete(oClientInfo, "tdAttributesLists", sSQL);
                DataMethods2.glDBDelete(oClientInfo, "tdAttributeTargets", sSQL);
                DataMethods2.glDBDelete(oClientInfo, "tdAttributes", sSQL);
            }

            if (bDatabase)
            {
                // If the DROP COLUMN fails, the method returns false before the list-view cleanup
                // below, so those settings stay in place.
                sSQL = "ALTER TABLE tdAttributeValues DROP COLUMN Attr_" + sAttribute;

                try
                {
                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                }
                catch (Exception ex)
                {
                    oClientInfo.oErrors.bAddErrObj(ex);
                    return false;
                }
            }

            //ListViewSettings bereinigen
            string sColumnName = "Attr_" + sAttribute;
            // Saved list-view columns named Attr_<name> are removed whatever bDefinition and
            // bDatabase are.
            DataMethods2.glDBDelete(oClientInfo, "tsListViewSettingCols", "ColumnName=" + sColumnName.gs2Sql());

            return true;
        }

        public static object gvntGetAttributeValue(ClientInfo oClientInfo, int lEntityID, int lRecordID, string sAttribute)
        {
            // Reads one attribute for one entity and record pair. Any exception from the lookup,
            // for example a column that does not exist, makes the result null.
            sAttribute = gsGetAttributeName(sAttribute);

            object vntVal;

            try
            {
                vntVal = DataMethods.gvntGetDBValue(oClientInfo, "Attr_" + sAttribute, "tdAttributeValues", "RecordID=" + lRecordID + " AND EntityID=" + lEntityID
                                                     , null, PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            catch
            {
                vntVal = null;
            }

            return vntVal;
        }

        public static string gsGetAttributeValue(ClientInfo oClientInfo, int lEntityID, int lRecordID, string sAttribute)
        {
            // String form of gvntGetAttributeValue, converted with gsCStr.
            return DataTypeFunctions.gsCStr(gvntGetAttributeValue(oClientInfo, lEntityID, lRecordID, sAttribute));
        }

        public static bool gbSetAttributeValue(ClientInfo oClientInfo, int lEntityID, int lRecordID, string sAttribute, object vntValue)
        {
            //getAttributeType
            sAttribute = gsGetAttributeName(sAttribute);

            string sChk;
            string sSQL;
            string sVal;
            Recordset rs1 = DataMethods.grsGetDBRecordset(oClientInfo, "AttributeType,FieldLength", "tdAttributes", "AttributeName=" + DataTools.gsStr2Sql(sAttribute), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (rs1.EOF) return false;

            int lType = rs1[0].lValue;
            int lLen = rs1[1].lValue;
            rs1.Close();

            // This key condition identifies the single value row and is reused for the existence
            // check, the update and the memo write.
            sChk = "RecordID=" + lRecordID + " AND EntityID=" + lEntityID;

            // A row holding only its keys is inserted first, so that the UPDATE or memo write
            // below has a row to change.
            if (!DataMethods.gbDBExists(oClientInfo, "RecordID", "tdAttributeValues", sChk, PublicEnums.wfEnumDataSources.wfDataSourceData))
            {
                sSQL = "INSERT INTO tdAttributeValues(RecordID,EntityID) VALUES (" + lRecordID + "," + lEntityID + ")";
                DataMethods2.glDBExecute(oClientInfo, sSQL);
            }

            sSQL = "";

            try
            {
                // Values whose string form is empty are written as NULL. If gsCStr throws, the
                // exception is swallowed and the value goes on to the type switch.
                if (DataTypeFunctions.gsCStr(vntValue).bIsNullOrEmpty()) sSQL = "NULL";
            }
            catch (Exception)
            {
            }

            if (sSQL.bIsNullOrEmpty())
            {
                // Turns the value into an SQL literal by type. For example, type 0 with lLen 5 and
                // "Hello world" stores gsStr2Sql("Hello"), and for type 4 "TRUE" lowercases to
                // "true" and gives -1.
                switch (lType)
                {
                    case 0:
                    case 5:
                    case 6:

                        sSQL = DataTools.gsStr2Sql(StringFunctions.Left(DataTypeFunctions.gsCStr(vntValue), lLen));
                        break;

                    case 1:

                        sSQL = DataTypeFunctions.glCInt(vntValue).ToString();
                        break;

                    case 2:

                        sSQL = DataTypeFunctions.Str(DataTypeFunctions.gcCCur(vntValue));
                        break;

                    case 3:

                        sSQL = DataTools.gsDate2Sql(vntValue);
                        break;

                    case 4:

                        sVal = StringFunctions.LCase(DataTypeFunctions.gsCStr(vntValue));

                        if (sVal == "j" || sVal == "true" || DataTypeFunctions.glCInt(vntValue) != 0) sSQL = "-1"; else sSQL = "0";

                        break;

                    case 7:
                    case 8:
                    case 10:

                        // Types 7, 8 and 10 leave sSQL empty here because they are written through
                        // gbUpdateMemo below, not through the SET clause.
                        break;

                    case 9:

                        // Type 9 keeps at most 10 characters, matching its nvarchar(10) column.
                        sSQL = DataTools.gsStr2Sql(StringFunctions.Left(DataTypeFunctions.gsCStr(vntValue), 10));
                        break;

                    default:
                        return false;
                }
            }

            sSQL = "Attr_" + sAttribute + " = " + sSQL;

            // The old value is read before the write so that both the events and the change log
            // can show it.
            string sOldValue = gsGetAttributeValue(oClientInfo, lEntityID, lRecordID, sAttribute);

            DynamicObject oParam = new DynamicObject();

            oParam.set_Prop("EntityID", lEntityID);
            oParam.set_Prop("RecordID", lRecordID);
            oParam.set_Prop("Attribute", sAttribute);
            oParam.set_Prop("NewValue", vntValue);
            oParam.set_Prop("OldValue", sOldValue);
            // A before-event handler can cancel the write, which returns false; the key-only row
            // inserted above remains in that case.
            if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "AttributeFields", "SetAttributeValue", "", oParam)) return false;

            // Memo types write the raw string form of the value with gbUpdateMemo, even when the
            // empty-value check set sSQL to NULL.
            if (lType == 7
                || lType == 8
                || lType == 10)
            {
                try
                {
                    DataMethods2.gbUpdateMemo(oClientInfo, "tdAttributeValues", "Attr_" + sAttribute, DataTypeFunctions.gsCStr(vntValue), sChk);
                }
                catch
                {
                    return false;
                }
            }
            else
            {
                try
                {
                    DataMethods2.glDBUpdate(oClientInfo, "tdAttributeValues", sSQL, sChk);
                }
                catch
                {
                    return false;
                }
            }

            // A change-log entry is written only when tsEntities gives a name for the entity; old
            // and new values are logged as strings.
            string sTableName = DataMethods.gsGetDBValue(oClientInfo, "EntityName", "tsEntities", "EntityID=" + lEntityID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (sTableName.bIsNotNullOrEmpty())
            {
                string sField = "Attr_" + sAttribute;
                ChangeLogMethods.gbWriteChangeLogChange(oClientInfo, sTableName, lRecordID.ToString(), "", sField, sOldValue, DataTypeFunctions.gsCStr(vntValue));
            }

            // The after event's result is ignored; the write has already succeeded at this point.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "AttributeFields", "SetAttributeValue", "", oParam);
            return true;
        }

        public static string gsGetAttributeName(string sAttribute)
        {
            // Space, *, +, - and / become "_", dots are removed, and then any remaining character
            // other than a word character, @, # or $ becomes "_". For example "Size (cm)" becomes
            // "Size__cm_"; the regex step is skipped when sName is null.
            string sName = sAttribute;

            sName = StringFunctions.Replace(sName, " ", "_", true);
            sName = StringFunctions.Replace(sName, "*", "_", true);
            sName = StringFunctions.Replace(sName, "+", "_", true);
            sName = StringFunctions.Replace(sName, "-", "_", true);
            sName = StringFunctions.Replace(sName, ".", "", true);
            sName = StringFunctions.Replace(sName, "/", "_", true);
            if (sName != null) sName = System.Text.RegularExpressions.Regex.Replace(sName, @"[^\w@#$]", "_");

            return sName;
        }

        /// <summary>
        /// SQL-Klausel für Suchexpose aus Suchmaske erzeugen
        /// </summary>
        /// <param name="oClientInfo">Client-Info-Klasse</param>
        /// <param name="lEntityID">EntityID des Suchobjektes</param>
        /// <param name="oRoot">XML-Knoten der Suchmaske</param>
        public static string gsGetClause(ClientInfo oClientInfo,
                                         int lEntityID,
                                         XmlNode oRoot)
        {
            // Builds a clause from a search mask whose children are use<Name> flags and value
            // nodes named cbo<Name>, txt<Name> or chk<Name>, with optional Null<Name> and chkNeg
            // nodes.
            XmlNode oNode;
            string sLogOp = "";
            string sIndex = "";
            string sUnderline = "";
            string sClause = "";
            int lType;
            string sOp = "";
            string sTableName;
            string sIndexField;
            string sNull;
            bool bNegative = false;

            // A chkAdd node with text -1 joins the field conditions with OR; anything else, or a
            // missing node, joins them with AND.
            XmlNode oAdd = oRoot.selectSingleNode("chkAdd");
            if (oAdd != null) sIndex = oAdd.text;
            if (sIndex != "-1")
                sLogOp = " AND ";
            else
                sLogOp = " OR ";

            foreach (XmlNode oNode2 in oRoot.childNodes())
            {
                // A child whose name starts with "use" (any case) and whose text is -1 enables a
                // field. The rest of its name is the attribute name, for example "useColor" gives
                // "Color".
                sIndex = StringFunctions.LCase(StringFunctions.Left(oNode2.nodeName, 3));

                if (sIndex == "use" && oNode2.text == "-1")
                {
                    sUnderline = StringFunctions.Mid(oNode2.nodeName, 4);

                    // The value node is looked up in this order: cbo, then txt, then chk; a field
                    // with none of them is skipped.
                    oNode = oRoot.selectSingleNode("cbo" + sUnderline);
                    if (oNode == null) oNode = oRoot.selectSingleNode("txt" + sUnderline);
                    if (oNode == null) oNode = oRoot.selectSingleNode("chk" + sUnderline);

                    if (oNode != null)
                    {
                        sIndex = oNode.text;
                        sNull = XmlFunctions.gsGetXMLSubNodeText(oRoot, "Null" + sUnderline, "");

                        if (sClause.bIsNotNullOrEmpty()) sClause = sClause + sLogOp;

                        //AttributeType
                        lType = DataMethods.glGetDBValue(oClientInfo, "AttributeType", "tdAttributes", "AttributeName=" + DataTools.gsStr2Sql(sUnderline), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                        // Type 5 always compares with "="; every other type may carry a leading
                        // operator, for example ">=100" gives sOp ">=" and value "100".
                        if (lType == 5) sOp = "=";
                        else mGetOperator(ref sOp, ref sIndex);

                        // The user wildcard "*" becomes the SQL "%".
                        sIndex = sIndex.Replace("*", "%");

                        // A value containing "%", or types 7 and 8, switches to LIKE and drops any
                        // operator parsed above; for example "Ber*" on City gives Attr_City Like
                        // gsStr2Sql("Ber%").
                        if (StringFunctions.InStr(-1, sIndex, "%", true) != 0 ||
                            lType == 7 ||
                            lType == 8)
                        {
                            sIndex = "Attr_" + sUnderline + " Like " + DataTools.gsStr2Sql(sIndex);
                        }
                        else if (lType == 1 || lType == 4)
                            sIndex = "Attr_" + sUnderline + " " + sOp + " " + DataTypeFunctions.glCInt(sIndex);
                        else if (lType == 2)
                            sIndex = "Attr_" + sUnderline + " " + sOp + " " + DataTypeFunctions.Str(DataTypeFunctions.gcCCur(sIndex));
                        else if (lType == 3)
                            sIndex = "Attr_" + sUnderline + " " + sOp + " " + DataTools.gsDate2Sql(sIndex);
                        else
                            sIndex = "Attr_" + sUnderline + " " + sOp + " " + DataTools.gsStr2Sql(sIndex);

                        //Null prüfen
                        if (sNull == "1") sIndex = sIndex + " OR Attr_" + sUnderline + " IS NULL ";
                        else if (sNull == "2") sIndex = "Attr_" + sUnderline + " IS NULL ";
                        else
                            if (sNull == "0")
                                bNegative = true;

                        // Each condition is wrapped in parentheses so that an added "OR ... IS
                        // NULL" stays grouped when conditions are joined with AND.
                        sClause = sClause + "(" + sIndex + ")";
                    }
                }
            }

            // When no field was enabled the result is an empty string, not an empty EXISTS.
            if (sClause.bIsNullOrEmpty()) return "";

            // The table name is read for the entity as passed in, before the remapping below, so
            // the correlation uses that entity's own table.
            sTableName = DataMethods.gsGetDBValue(oClientInfo, "DBTableName", "tsEntities", "EntityID=" + lEntityID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // For the listed entity IDs 1100 to 1700, attribute rows are looked up under entity
            // 1000 and correlated on AddressID; every other entity uses its own ID and the
            // DBIndexField from tsEntities.
            switch (lEntityID)
            {
                case 1100:
                    lEntityID = 1000;
                    sIndexField = "AddressID";
                    break;

                case 1200:
                    lEntityID = 1000;
                    sIndexField = "AddressID";
                    break;

                case 1300:
                    lEntityID = 1000;
                    sIndexField = "AddressID";
                    break;

                case 1400:
                    lEntityID = 1000;
                    sIndexField = "AddressID";
                    break;

                case 1500:
                    lEntityID = 1000;
                    sIndexField = "AddressID";
                    break;

                case 1700:
                    lEntityID = 1000;
                    sIndexField = "AddressID";
                    break;

                default:
                    sIndexField = DataMethods.gsGetDBValue(oClientInfo, "DBIndexField", "tsEntities", "EntityID=" + lEntityID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    break;
            }

            // A correlated EXISTS matches records that have an attribute row satisfying the
            // combined conditions.
            sClause = " EXISTS(SELECT * FROM tdAttributeValues  WHERE EntityID= " +
                     lEntityID + "   AND RecordID=" + sTableName + "." + sIndexField + "   AND (" + sClause + "))";

            // Unless some field asked for Null option "0", records that have no attribute row at
            // all also match.
            if (!bNegative)
                sClause = "(" + sClause + " OR  NOT EXISTS(SELECT * FROM tdAttributeValues  WHERE EntityID= " +
                    lEntityID + "   AND RecordID=" + sTableName + "." + sIndexField + ") )";

            XmlNode oNegative = oRoot.selectSingleNode("chkNeg");

            // A chkNeg node with text -1 negates the whole clause, including the NOT EXISTS
            // alternative.
            if (oNegative != null)
            {
                if (oNegative.text == "-1") sClause = " NOT " + sClause;
            }

            return sClause;
        }

        public static bool gbIsAddressAttribute(ClientInfo oClientInfo, string sEntityName)
        {
            // The entity name is compared in lower case, so "Customers" and "customers" both
            // return true.
            switch (StringFunctions.LCase(sEntityName))
            {
                case "addresses":
                case "customers":
                case "suppliers":
                case "prospects":
                case "representatives":
                case "competitors":
                case "employees":
                case "hrmemployees":
                    return true;

                default:
                    return false;
            }
        }

        public static int glGetAttributeSubType(ClientInfo oClientInfo, string sEntityName)
        {
            // Each known entity maps to a single power of two; employees and hrmemployees share
            // 64, and any other name gives 0.
            switch (StringFunctions.LCase(sEntityName))
            {
                case "addresses":
                    return 1;

                case "customers":
                    return 2;

                case "suppliers":
                    return 4;

                case "prospects":
                    return 8;

                case "representatives":
                    return 16;

                case "competitors":
                    return 32;

                case "employees":
                case "hrmemployees":
                    return 64;

                default:
                    return 0;
            }
        }

        private static string msGetSQLDataType(int lType, int lLen)
        {
            // A length of 0 falls back to 255, so nvarchar(0) is never produced; each result
            // starts with a space so it can be appended directly after the column name.
            if (lLen == 0) lLen = 255;

            switch (lType)
            {
                case 0:
                case 5:
                case 6:

                    return " nvarchar(" + lLen + ") NULL ";

                case 1:
                case 4:

                    return " int NULL ";

                case 2:

                    return " decimal(19,4) NULL ";

                case 3:

                    return " datetime NULL ";

                case 7:
                case 8:
                case 10:

                    return " nvarchar(max) NULL ";

                case 9:

                    return " nvarchar(10) NULL ";

                // Unknown types return an empty string.
                default:
                    return "";
            }
        }

        private static bool mbFieldExists(ClientInfo oClientInfo, string sField)
        {
            string sSQL;
            Recordset rs1;
            bool bExists = false;

            // Checks syscolumns for the column on tdAttributeValues and selects -1 or 0 as Erg.
            // One row is returned per tdGeneralProperties row, so if that table is empty the
            // recordset is at EOF and the result stays false.
            sSQL = "IF EXISTS(SELECT * FROM syscolumns WHERE id = OBJECT_ID('tdAttributeValues') "
                     + " AND name = " + DataTools.gsStr2Sql(sField) + ") "
                     + " BEGIN SELECT -1 AS Erg FROM tdGeneralProperties END "
                     + " ELSE BEGIN SELECT 0 AS Erg FROM tdGeneralProperties END";

            rs1 = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

            if (!rs1.EOF)
            {
                bExists = rs1["Erg"].bValue;
            }
            rs1.Close();

            return bExists;
        }

        /// <summary>
        /// Prüft Operator in gegebenem Wert und trennt ihn
        /// </summary>
        /// <param name="sOp">Operator</param>
        /// <param name="sVal">Wert</param>
        private static void mGetOperator(ref string sOp, ref string sVal)
        {
            // Spaces are removed before parsing, for example "> = 5" gives sOp ">=" and sVal "5".
            // When no operator is found, sVal keeps its original text including spaces, and sOp
            // stays "=".
            string sIndex = sVal.Replace(" ", "");
            string sVal1 = StringFunctions.Left(sIndex, 1);
            string sVal2 = StringFunctions.Left(sIndex, 2);
            sOp = "=";

            // Two-character operators are checked first so that ">=" is not read as ">" followed
            // by a value "=5".
            if (sVal2 == "<>" || sVal2 == "<=" || sVal2 == ">=")
            {
                sOp = sVal2;
                sVal = StringFunctions.Mid(sIndex, 3);
            }
            else
                if (sVal1 == "=" || sVal1 == "<" || sVal1 == ">")
                {
                    sOp = sVal1;
                    sVal = StringFunctions.Mid(sIndex, 2);
                }

        }


    }
}
