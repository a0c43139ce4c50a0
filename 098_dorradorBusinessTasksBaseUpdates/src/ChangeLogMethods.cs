/*
 * Records audit entries for inserts, changes and deletes of entity records. Each action writes a
 * header row into tsChangeLog and, unless the entity's LogType is ltMinimal, one tsChangeLogValues
 * row per field. The Recordset and DynamicObject overloads collect or compare field values, join
 * them with the "$;$" separator and pass them to the string overloads. The string overloads raise
 * a before-event that can cancel the write, resolve the entity ID and its LogType, and stop early
 * for ltNone. New and change writes reuse a main log ID from the session cache when one is stored
 * for that entity and record. The maximum name and value column lengths are read from table
 * metadata once per session and then cached.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using static dorrador.Sys.Tools.StringFunctions;

namespace dorrador.BusinessTasks.Base.Updates.General
{
    /// <summary>
    /// Stateless set of static helpers; the only state shared between calls lives in
    /// oClientInfo.oSessionCache (reused main log IDs and cached column lengths).
    /// </summary>
    public class ChangeLogMethods
    {
        /// <summary>
        /// Looks up the entity's LogType in tsChangeLogTables by numeric entity ID and returns true
        /// for any nonzero value.
        /// </summary>
        public static bool gbChangeLog(ClientInfo oClientInfo, int lEntityID)
        {
            int lLogType = DataMethods.glGetDBValue(
                oClientInfo, 
                "LogType", 
                "tsChangeLogTables", 
                "EntityID=" + lEntityID, 
                0);

            if (lLogType != 0)
                return true;
            else
                return false;
        }

        /// <summary>
        /// Narrower than gbChangeLog: it returns true only when LogType is exactly 2, so 0 and any
        /// other nonzero type both give false.
        /// </summary>
        public static bool gbChangeLogWithValues(ClientInfo oClientInfo, int lEntityID)
        {
            int lLogType = DataMethods.glGetDBValue(
                oClientInfo, 
                "LogType", 
                "tsChangeLogTables", 
                "EntityID=" + lEntityID, 
                0);

            if (lLogType == 2)
                return true;
            else
                return false;
        }

        /// <summary>
        /// Passes an empty user name, so the full overload falls back to the session's current
        /// user.
        /// </summary>
        public static bool gbWriteChangeLogNew(
            ClientInfo oClientInfo, 
            String sEntity, 
            String sRecordID, 
            String sSubType, 
            String sFields, 
            String sNewValues)
        {
            return gbWriteChangeLogNew(
                oClientInfo, 
                sEntity, 
                sRecordID, 
                sSubType, 
                sFields, 
                sNewValues, 
                "");
        }

        /// <summary>
        /// Writes an insert entry from "$;$"-separated field names and values whose positions must
        /// line up. It returns false only when a before-event handler cancels. It returns true when
        /// the write succeeds and also when logging is off for the entity, so true does not prove
        /// that a row was written.
        /// </summary>
        public static bool gbWriteChangeLogNew(
            ClientInfo oClientInfo, 
            String sEntity, 
            String sRecordID, 
            String sSubType, 
            String sFields, 
            String sNewValues, 
            String sUserName)
        {
            int lLogID;
            int lEntityID;
            int lLogType;
            int lActionType;
            int lRecordID;
            int i;
            int lMaxLen;
            int lMaxValLen;
            string sRecordDesc;
            string sSQL;
            string[] asFields;
            string[] asNewValues;

            // The arguments are packed into a DynamicObject so that "ChangeLog"/"New" before-event
            // handlers for this entity can inspect them; a false result aborts before any database
            // access.
            DynamicObject oDynChLNew = new DynamicObject();
            oDynChLNew.set_Prop("Entity", sEntity);
            oDynChLNew.set_Prop("RecordID", sRecordID);
            oDynChLNew.set_Prop("SubType", sSubType);
            oDynChLNew.set_Prop("Fields", sFields);
            oDynChLNew.set_Prop("NewValues", sNewValues);
            if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ChangeLog", "New", sEntity, oDynChLNew)) return false;

            // The entity name is quoted with gsStr2Sql to find the numeric EntityID, and that ID
            // then selects the entity's LogType row.
            lEntityID = DataMethods.glGetDBValue(
                oClientInfo, 
                "EntityID", 
                "tsEntities", 
                "EntityName=" + DataTools.gsStr2Sql(sEntity), 
                0);
            lLogType = DataMethods.glGetDBValue(
                oClientInfo, 
                "LogType", 
                "tsChangeLogTables", 
                "EntityID=" + lEntityID, 
                0);
            if (lLogType == (int)PublicConstants.cwfChangeLog_LogTypes.ltNone)
                return true;	// Änderungsprotokoll wird nicht aufgezeichnet

            lActionType = (int)PublicConstants.cwfChangeLog_ActionTypes.ltInsert;
            // The header stores the record ID as an int, so a non-numeric sRecordID is stored as
            // whatever glCInt returns for it.
            lRecordID = DataTypeFunctions.glCInt(sRecordID);
            // Uses the screen description as a short label for the header. An empty result becomes
            // the translated word "leer" in parentheses, and a longer one is cut to its first 30
            // characters, so a 45-character description keeps only characters 1 to 30.
            sRecordDesc = Entities.gsGetEntityDesc(oClientInfo, sEntity, lRecordID, (int)PublicConstants.cwfEntDescTypes.entdScreen);
            if (Sys.Data.Extensions.bIsNullOrEmpty(sRecordDesc))
                sRecordDesc = "(" + Dictionary.gsTranslate(oClientInfo, "leer") + ")";
            else if (Len(sRecordDesc) > 30)
                sRecordDesc = Left(sRecordDesc, 30);

            // An empty user name falls back to the session's current user.
            if (Sys.Data.Extensions.bIsNullOrEmpty(sUserName))
                sUserName = oClientInfo.oClientProperties.sCurrentUser;

            // Gibt es für diesen Text in diesem Aufruf bereits einen ChangeLogEintrag?
            lLogID = oClientInfo.oSessionCache.glGetValue(
                "ChangeLog", 
                "New", 
                "UseMainLogID" + "$" + lEntityID + "$" + lRecordID, 0);
            // With entity 12 and record 345 the cache key is "UseMainLogID$12$345". A cached
            // nonzero ID means the value rows below are attached to that existing header, and 0
            // means a new header is written first.
            if (lLogID == 0)
            {
                // Hauptlogeintrag schreiben
                lLogID = RecordID.glGetNextRecordID(oClientInfo, "tsChangeLog");
                sSQL = "INSERT INTO tsChangeLog(LogID,EntityID,RecordID,SubType,ChangeDate,UserName,ChangeType,RecordDesc) " +
                        " VALUES (" + lLogID + "," + 
                        lEntityID + "," + 
                        lRecordID + "," + 
                        DataTools.gsStr2Sql(sSubType) + "," + 
                        DataTools.gsDateTime2Sql(DateTime.Now) + "," + 
                        DataTools.gsStr2Sql(sUserName) + "," + 
                        lActionType + "," + 
                        DataTools.gsStr2Sql(sRecordDesc) +
                        ")";
                DataMethods2.glDBExecute(oClientInfo, sSQL);
                // After writing a header, this resets LastMainLogID in the same "ChangeLog"/"New"
                // cache area to 0.
                oClientInfo.oSessionCache.gbSetValue("ChangeLog", "New", "LastMainLogID", 0);
            }
            if (lLogType == (int)PublicConstants.cwfChangeLog_LogTypes.ltMinimal)
                return true;	// Nur den Hauptlogeintrag schreiben!

            // Es müssen zusätzliche ChangeLog-Einträge erstellt werden, also sind auf jeden Fall die
            // Feldnamen vorhanden.	
            if (Sys.Data.Extensions.bIsNullOrEmpty(sFields))
                return true;

            // The value array is indexed by field position, so sNewValues needs at least as many
            // "$;$" parts as sFields.
            asFields = Split(sFields, "$;$");
            asNewValues = Split(sNewValues, "$;$");

            // Spaltenlänge  aus der Tabelle tsChangeLogValues ermitteln
            lMaxLen = mlGetFieldNameLen(oClientInfo);
            lMaxValLen = mlGetFieldValueLen(oClientInfo);

            // The field name is lower-cased before the comparison, so "Password" and "PASSWORD"
            // are masked as well.
            for (i = 0; i <= BasicFunctions.UBound(asFields); i++)
            {
                // Passwort wird mit ******** geloggt
                if (LCase(asFields[i]) == "password")
                    asNewValues[i] = "********";

                // ValueOld is written as SQL NULL because an inserted record has no previous
                // value.
                sSQL = "INSERT INTO tsChangeLogValues(LogID,FieldName,ValueOld,ValueNew) " +
                        "VALUES(" + lLogID + "," +
                        DataTools.gsStr2Sql(Left(asFields[i], lMaxLen)) + "," +
                        "NULL" + "," +
                        DataTools.gsStr2Sql(Left(asNewValues[i], lMaxValLen)) + ")";
                DataMethods2.glDBExecute(oClientInfo, sSQL);
            }

            return true;
        }

        /// <summary>
        /// Passes an empty user name, so the eight-argument overload and then the nine-argument
        /// string version resolve the current user.
        /// </summary>
        public static bool gbWriteChangeLogChange(
            ClientInfo oClientInfo, 
            String sEntity, 
            String sRecordID, 
            String sSubType, 
            String sFields, 
            String sOldValues, 
            String sNewValues)
        {
            return gbWriteChangeLogChange(
                oClientInfo, sEntity, sRecordID, 
                sSubType, sFields, sOldValues, 
                sNewValues, "");
        }

        /// <summary>
        /// Passes a null table name, which gs2Sql turns into the ChangeTable value of the header.
        /// </summary>
        public static bool gbWriteChangeLogChange(
            ClientInfo oClientInfo, 
            String sEntity, 
            String sRecordID, 
            String sSubType, 
            String sFields, 
            String sOldValues, 
            String sNewValues, 
            String sUserName)
        {
            return gbWriteChangeLogChange(oClientInfo, 
                sEntity, sRecordID, sSubType, 
                sFields, sOldValues, sNewValues, 
                sUserName, null);
        }

        /// <summary>
        /// Array form of the change writer; the arrays are joined with "$;$" only for the
        /// before-event object, and the loop below works directly on them. asOldValues and
        /// asNewValues must be at least as long as asFields. Password masking writes into the
        /// caller's arrays, so after the call those entries hold "********".
        /// </summary>
        public static bool gbWriteChangeLogChange(
            ClientInfo oClientInfo, 
            String sEntity, 
            String sRecordID, 
            String sSubType, 
            string[] asFields, 
            string[] asOldValues, 
            string[] asNewValues, 
            String sUserName, 
            String sTable)
        {
            int lLogID;
            int lEntityID;
            int lLogType;
            int lActionType;
            int lRecordID;
            int i;
            int lMaxLen;
            int lMaxValLen;

            string sRecordDesc;
            string sSQL;

            DynamicObject oDynChLChange = new DynamicObject();
            oDynChLChange.set_Prop("Entity", sEntity);
            oDynChLChange.set_Prop("RecordID", sRecordID);
            oDynChLChange.set_Prop("SubType", sSubType);
            oDynChLChange.set_Prop("Fields", string.Join("$;$", asFields));
            oDynChLChange.set_Prop("OldValues", string.Join("$;$", asOldValues));
            oDynChLChange.set_Prop("NewValues", string.Join("$;$", asNewValues));
            if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ChangeLog", "Change", sEntity, oDynChLChange)) return false;

            lEntityID = DataMethods.glGetDBValue(
                oClientInfo, 
                "EntityID", 
                "tsEntities", 
                "EntityName=" + DataTools.gsStr2Sql(sEntity), 
                0);
            lLogType = DataMethods.glGetDBValue(
                oClientInfo, 
                "LogType", 
                "tsChangeLogTables", 
                "EntityID=" + lEntityID, 
                0);
            // ltNone returns true without writing anything, the same result as a completed write.
            if (lLogType == (int)PublicConstants.cwfChangeLog_LogTypes.ltNone)
                return true;	// Änderungsprotokoll wird nicht aufgezeichnet

            // Unlike the insert writer, the header here also fills ChangeTable from sTable.
            lActionType = (int)PublicConstants.cwfChangeLog_ActionTypes.ltChange;
            lRecordID = DataTypeFunctions.glCInt(sRecordID);
            sRecordDesc = Entities.gsGetEntityDesc(
                oClientInfo, 
                sEntity, 
                lRecordID, 
                (int)PublicConstants.cwfEntDescTypes.entdScreen);
            if (Sys.Data.Extensions.bIsNullOrEmpty(sRecordDesc))
                sRecordDesc = "(" + Dictionary.gsTranslate(oClientInfo, "leer") + ")";
            else if (Len(sRecordDesc) > 30)
                sRecordDesc = Left(sRecordDesc, 30);

            // Wenn Silent, dann soll Silent-User genommen werden.
            if (Sys.Data.Extensions.bIsNullOrEmpty(sUserName))
                sUserName = oClientInfo.oClientProperties.sCurrentUser;

            // Gibt es für diesen Text in diesem Aufruf bereits einen ChangeLogEintrag?
            lLogID = oClientInfo.oSessionCache.glGetValue(
                "ChangeLog", 
                "Change", 
                "UseMainLogID" + "$" + lEntityID + "$" + lRecordID, 0);
            if (lLogID == 0)
            {
                // Hauptlogeintrag schreiben
                lLogID = RecordID.glGetNextRecordID(oClientInfo, "tsChangeLog");
                sSQL = "INSERT INTO tsChangeLog(LogID,EntityID,RecordID,SubType,ChangeDate,UserName,ChangeType,RecordDesc,ChangeTable) " +
                        " VALUES (" + lLogID + "," +
                        lEntityID + "," +
                        lRecordID + "," +
                        DataTools.gsStr2Sql(sSubType) + "," +
                        DataTools.gsDateTime2Sql(DateTime.Now) + "," +
                        DataTools.gsStr2Sql(sUserName) + "," +
                        lActionType + "," +
                        DataTools.gsStr2Sql(sRecordDesc) +
                        "," + Sys.Data.Extensions.gs2Sql(sTable) +
                        ")";
                DataMethods2.glDBExecute(oClientInfo, sSQL);
                oClientInfo.oSessionCache.gbSetValue("ChangeLog", "Change", "LastMainLogID", 0);
            }
            // ltMinimal stops after the header, so no per-field rows are written.
            if (lLogType == (int)PublicConstants.cwfChangeLog_LogTypes.ltMinimal)
                return true;	// Nur den Hauptlogeintrag schreiben!

            // An empty field array leaves only the header row.
            if (asFields.Length == 0)
                return true;

            // Spaltenlänge  aus der Tabelle tsChangeLogValues ermitteln
            lMaxLen = mlGetFieldNameLen(oClientInfo);
            lMaxValLen = mlGetFieldValueLen(oClientInfo);

            for (i = 0; i <= BasicFunctions.UBound(asFields); i++)
            {
                // Passwort wird mit ******** geloggt
                if (LCase(asFields[i]) == "password")
                {
                    // Old and new values are both masked so that neither side of a password change
                    // reaches the log.
                    asNewValues[i] = "********";
                    asOldValues[i] = "********";
                }

                sSQL = "INSERT INTO tsChangeLogValues(LogID,FieldName,ValueOld,ValueNew) " +
                        "VALUES(" + lLogID + "," +
                        DataTools.gsStr2Sql(Left(asFields[i], lMaxLen)) + "," +
                        DataTools.gsStr2Sql(Left(asOldValues[i], lMaxValLen)) + "," +
                        DataTools.gsStr2Sql(Left(asNewValues[i], lMaxValLen)) + ")";
                DataMethods2.glDBExecute(oClientInfo, sSQL);
            }

            return true;
        }

        /// <summary>
        /// String form of the change writer with an explicit table name; it follows the same steps
        /// as the array form but splits its three "$;$" lists first.
        /// </summary>
        public static bool gbWriteChangeLogChange(
            ClientInfo oClientInfo, 
            String sEntity, 
            String sRecordID, 
            String sSubType, 
            String sFields, 
            String sOldValues, 
            String sNewValues, 
            String sUserName, 
            String sTable)
        {
            int lLogID;
            int lEntityID;
            int lLogType;
            int lActionType;
            int lRecordID;
            int i;
            int lMaxLen;
            int lMaxValLen;
            string sRecordDesc;
            string sSQL;
            string[] asFields;
            string[] asNewValues;
            string[] asOldValues;

            DynamicObject oDynChLChange = new DynamicObject();
            oDynChLChange.set_Prop("Entity", sEntity);
            oDynChLChange.set_Prop("RecordID", sRecordID);
            oDynChLChange.set_Prop("SubType", sSubType);
            oDynChLChange.set_Prop("Fields", sFields);
            oDynChLChange.set_Prop("OldValues", sOldValues);
            oDynChLChange.set_Prop("NewValues", sNewValues);
            if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ChangeLog", "Change", sEntity, oDynChLChange)) return false;

            lEntityID = DataMethods.glGetDBValue(
                oClientInfo, 
                "EntityID", 
                "tsEntities", 
                "EntityName=" + DataTools.gsStr2Sql(sEntity), 
                0);
            lLogType = DataMethods.glGetDBValue(
                oClientInfo, 
                "LogType", 
                "tsChangeLogTables", 
                "EntityID=" + lEntityID, 
                0);
            if (lLogType == (int)PublicConstants.cwfChangeLog_LogTypes.ltNone)
                return true;	// Änderungsprotokoll wird nicht aufgezeichnet

            lActionType = (int)PublicConstants.cwfChangeLog_ActionTypes.ltChange;
            lRecordID = DataTypeFunctions.glCInt(sRecordID);
            sRecordDesc = Entities.gsGetEntityDesc(
                oClientInfo, 
                sEntity, 
                lRecordID, 
                (int)PublicConstants.cwfEntDescTypes.entdScreen);
            if (Sys.Data.Extensions.bIsNullOrEmpty(sRecordDesc))
                sRecordDesc = "(" + Dictionary.gsTranslate(oClientInfo, "leer") + ")";
            else if (Len(sRecordDesc) > 30)
                sRecordDesc = Left(sRecordDesc, 30);

            // Wenn Silent, dann soll Silent-User genommen werden.
            if (Sys.Data.Extensions.bIsNullOrEmpty(sUserName))
                sUserName = oClientInfo.oClientProperties.sCurrentUser;

            // Gibt es für diesen Text in diesem Aufruf bereits einen ChangeLogEintrag?
            lLogID = oClientInfo.oSessionCache.glGetValue(
                "ChangeLog", 
                "Change", 
                "UseMainLogID" + "$" + lEntityID + "$" + lRecordID, 0);
            if (lLogID == 0)
            {
                // Hauptlogeintrag schreiben
                lLogID = RecordID.glGetNextRecordID(oClientInfo, "tsChangeLog");
                sSQL = "INSERT INTO tsChangeLog(LogID,EntityID,RecordID,SubType,ChangeDate,UserName,ChangeType,RecordDesc,ChangeTable) " +
                        " VALUES (" + lLogID + "," +
                        lEntityID + "," +
                        lRecordID + "," +
                        DataTools.gsStr2Sql(sSubType) + "," +
                        DataTools.gsDateTime2Sql(DateTime.Now) + "," +
                        DataTools.gsStr2Sql(sUserName) + "," +
                        lActionType + "," +
                        DataTools.gsStr2Sql(sRecordDesc) +
                        "," + Sys.Data.Extensions.gs2Sql(sTable) +
                        ")";
                DataMethods2.glDBExecute(oClientInfo, sSQL);
                oClientInfo.oSessionCache.gbSetValue("ChangeLog", "Change", "LastMainLogID", 0);
            }
            if (lLogType == (int)PublicConstants.cwfChangeLog_LogTypes.ltMinimal)
                return true;	// Nur den Hauptlogeintrag schreiben!

            // Es müssen zusätzliche ChangeLog-Einträge erstellt werden, also sind auf jeden Fall die
            // Feldnamen vorhanden.	
            if (Sys.Data.Extensions.bIsNullOrEmpty(sFields))
                return true;

            // Old and new values are split separately and indexed by field position, so both lists
            // need at least as many parts as sFields.
            asFields = Split(sFields, "$;$");
            asNewValues = Split(sNewValues, "$;$");
            asOldValues = Split(sOldValues, "$;$");

            // Spaltenlänge  aus der Tabelle tsChangeLogValues ermitteln
            lMaxLen = mlGetFieldNameLen(oClientInfo);
            lMaxValLen = mlGetFieldValueLen(oClientInfo);

            for (i = 0; i <= BasicFunctions.UBound(asFields); i++)
            {
                // Passwort wird mit ******** geloggt
                if (LCase(asFields[i]) == "password")
                {
                    asNewValues[i] = "********";
                    asOldValues[i] = "********";
                }

                // Each changed field gets one row holding its old and new value, both cut to the
                // length of the ValueOld column.
                sSQL = "INSERT INTO tsChangeLogValues(LogID,FieldName,ValueOld,ValueNew) " +
                        "VALUES(" + lLogID + "," +
                        DataTools.gsStr2Sql(Left(asFields[i], lMaxLen)) + "," +
                        DataTools.gsStr2Sql(Left(asOldValues[i], lMaxValLen)) + "," +
                        DataTools.gsStr2Sql(Left(asNewValues[i], lMaxValLen)) + ")";
                DataMethods2.glDBExecute(oClientInfo, sSQL);
            }

            return true;
        }

        /// <summary>
        /// Passes an empty user name so the current session user is recorded.
        /// </summary>
        public static bool gbWriteChangeLogDelete(
            ClientInfo oClientInfo, 
            String sEntity, 
            String sRecordID, 
            String sSubType)
        {
            return gbWriteChangeLogDelete(oClientInfo, sEntity, sRecordID, sSubType, "");
        }

        /// <summary>
        /// Drops the log ID from glWriteChangeLogDelete and always returns true, even when the
        /// event cancelled or logging is off.
        /// </summary>
        public static bool gbWriteChangeLogDelete(
            ClientInfo oClientInfo, 
            String sEntity, 
            String sRecordID, 
            String sSubType, 
            String sUserName)
        {
            glWriteChangeLogDelete(oClientInfo, sEntity, sRecordID, sSubType, sUserName);
            return true;
        }

        /// <summary>
        /// Writes only a header row for a deleted record and returns its new LogID, or 0 when a
        /// before-event cancels or the entity's LogType is ltNone. It does not consult the session
        /// cache, so every call creates a new header, and no tsChangeLogValues rows are written.
        /// </summary>
        public static int glWriteChangeLogDelete(
            ClientInfo oClientInfo, 
            String sEntity, 
            String sRecordID, 
            String sSubType, 
            String sUserName)
        {
            int lLogID;
            int lEntityID;
            int lLogType;
            int lActionType;
            int lRecordID;
            string sRecordDesc;
            string sSQL;

            DynamicObject oDynChLDelete = new DynamicObject();
            oDynChLDelete.set_Prop("Entity", sEntity);
            oDynChLDelete.set_Prop("RecordID", sRecordID);
            oDynChLDelete.set_Prop("SubType", sSubType);
            if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ChangeLog", "Delete", sEntity, oDynChLDelete)) return 0;

            lEntityID = DataMethods.glGetDBValue(
                oClientInfo, 
                "EntityID", 
                "tsEntities", 
                "EntityName=" + DataTools.gsStr2Sql(sEntity), 
                0);
            lLogType = DataMethods.glGetDBValue(
                oClientInfo, 
                "LogType", 
                "tsChangeLogTables", 
                "EntityID=" + lEntityID, 
                0);
            if (lLogType == (int)PublicConstants.cwfChangeLog_LogTypes.ltNone)
                return 0;	// Änderungsprotokoll wird nicht aufgezeichnet

            lActionType = (int)PublicConstants.cwfChangeLog_ActionTypes.ltDelete;
            lRecordID = DataTypeFunctions.glCInt(sRecordID);
            // The general property "ChangeLogDelete_ShortDesc" chooses the screen description;
            // otherwise the dependencies description is used. In both cases the result is cut to
            // 30 characters below.
            if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "ChangeLogDelete_ShortDesc"))
                sRecordDesc = Entities.gsGetEntityDesc(
                    oClientInfo, 
                    sEntity, 
                    lRecordID, 
                    (int)PublicConstants.cwfEntDescTypes.entdScreen);
            else
                sRecordDesc = Entities.gsGetEntityDesc(
                    oClientInfo, 
                    sEntity, 
                    lRecordID, 
                    (int)PublicConstants.cwfEntDescTypes.entdDependencies);
            // An empty description is stored as "*" here, whereas the insert and change writers
            // use the translated "leer" label.
            if (Sys.Data.Extensions.bIsNullOrEmpty(sRecordDesc))
                sRecordDesc = "*";
            else if (Len(sRecordDesc) > 30)
                sRecordDesc = Left(sRecordDesc, 30);

            // Wenn Silent, dann soll Silent-User genommen werden.
            if (Sys.Data.Extensions.bIsNullOrEmpty(sUserName))
                sUserName = oClientInfo.oClientProperties.sCurrentUser;

            // Hauptlogeintrag schreiben
            lLogID = RecordID.glGetNextRecordID(oClientInfo, "tsChangeLog");
            sSQL = "INSERT INTO tsChangeLog(LogID,EntityID,RecordID,SubType,ChangeDate,UserName,ChangeType,RecordDesc) " +
                    " VALUES (" + lLogID + "," +
                    lEntityID + "," +
                    lRecordID + "," +
                    DataTools.gsStr2Sql(sSubType) + "," +
                    DataTools.gsDateTime2Sql(DateTime.Now) + "," +
                    DataTools.gsStr2Sql(sUserName) + "," +
                    lActionType + "," +
                    DataTools.gsStr2Sql(sRecordDesc) +
                    ")";
            DataMethods2.glDBExecute(oClientInfo, sSQL);

            // Callers can pass this ID to gDeleteLogEntry to remove the header again.
            return lLogID;
        }

        /// ----------------------------------------------------------------------------
        /// Prozedur: gDeleteLogEntry
        /// Beschreibung: löscht einen kompletten change log eintrag
        /// in der tsChangeLog Tabelle
        /// Parameter: 
        /// lLogID -> Key to tsChangeLog tabelle
        /// ----------------------------------------------------------------------------
        public static void gDeleteLogEntry(ClientInfo oClientInfo, int lLogID)
        {
            // Removes tsChangeLog rows whose LogID matches, using a query parameter rather than
            // building the SQL string.
            DataMethods2.glDBDeletePQ(oClientInfo, "tsChangeLog", "LogID=@LogID", new QueryParams("LogID", lLogID));
        }

        /// <summary>
        /// Passes an empty user name to the Recordset overload below.
        /// </summary>
        public static bool gbWriteChangeLogNew(ClientInfo oClientInfo, String sEntity, String sRecordID, String sSubType, Recordset rsNew)
        {
            return gbWriteChangeLogNew(oClientInfo, sEntity, sRecordID, sSubType, rsNew, "");
        }

        /// <summary>
        /// Builds the field and value lists from the current row of rsNew and skips fields whose
        /// value is null or empty. On EOF, or when every field is empty, it returns true without
        /// raising an event or writing anything.
        /// </summary>
        public static bool gbWriteChangeLogNew(
            ClientInfo oClientInfo, 
            String sEntity, 
            String sRecordID, 
            String sSubType, 
            Recordset rsNew, 
            String sUserName)
        {
            string sFields = "";
            string sValueNew = "";

            if (rsNew.EOF)
                return true;

            foreach (Field oFld in rsNew.Fields)
            {
                if (Sys.Data.Extensions.bIsNotNullOrEmpty(oFld.sValue))
                {
                    // Every entry is prefixed with "$;$". With fields A="x", B="" and C="y" this
                    // builds "$;$A$;$C" and "$;$x$;$y".
                    sFields = sFields + "$;$" + oFld.Name;
                    sValueNew = sValueNew + "$;$" + oFld.sValue;
                }
            }

            if (Sys.Data.Extensions.bIsNullOrEmpty(sFields))
                return true;

            // Taking the text from the fourth character drops the leading three-character
            // separator, which turns the example into "A$;$C" and "x$;$y".
            sFields = Mid(sFields, 4);
            sValueNew = Mid(sValueNew, 4);
            return gbWriteChangeLogNew(oClientInfo, sEntity, sRecordID, sSubType, sFields, sValueNew, sUserName);
        }

        /// <summary>
        /// Passes an empty user name to the DynamicObject overload below.
        /// </summary>
        public static bool gbWriteChangeLogNew(ClientInfo oClientInfo, String sEntity, String sRecordID, String sSubType, DynamicObject oDynNew)
        {
            return gbWriteChangeLogNew(oClientInfo, sEntity, sRecordID, sSubType, oDynNew, "");
        }

        /// <summary>
        /// Same as the Recordset insert overload, but it reads each property's value through gsCStr
        /// and skips those that convert to null or empty.
        /// </summary>
        public static bool gbWriteChangeLogNew(
            ClientInfo oClientInfo, 
            String sEntity, 
            String sRecordID, 
            String sSubType, 
            DynamicObject oDynNew, 
            String sUserName)
        {
            string sFields = "";
            string sValueNew = "";

            int i;
            DynamicObjectProperty prop;

            // Properties are read by index from 0 to lPropertyCount - 1, so the logged field order
            // follows the property order.
            for (i = 0; i <= oDynNew.lPropertyCount - 1; i++)
            {
                prop = oDynNew.get_oProperty(i);
                if (Sys.Data.Extensions.bIsNotNullOrEmpty(DataTypeFunctions.gsCStr(prop.vntValue)))
                {
                    sFields = sFields + "$;$" + prop.sName;
                    sValueNew = sValueNew + "$;$" + DataTypeFunctions.gsCStr(prop.vntValue);
                }
            }

            if (Sys.Data.Extensions.bIsNullOrEmpty(sFields))
                return true;

            sFields = Mid(sFields, 4);
            sValueNew = Mid(sValueNew, 4);
            return gbWriteChangeLogNew(oClientInfo, sEntity, sRecordID, sSubType, sFields, sValueNew, sUserName);
        }

        /// <summary>
        /// Passes an empty user name to the next overload.
        /// </summary>
        public static bool gbWriteChangeLogChange(
            ClientInfo oClientInfo, 
            String sEntity, 
            String sRecordID, 
            String sSubType, 
            Recordset rsOld, 
            Recordset rsNew)
        {
            return gbWriteChangeLogChange(oClientInfo, sEntity, sRecordID, sSubType, rsOld, rsNew, "");
        }

        /// <summary>
        /// Supplies a throwaway ref string, so the list of changed fields is not returned to the
        /// caller.
        /// </summary>
        public static bool gbWriteChangeLogChange(
            ClientInfo oClientInfo, 
            String sEntity, 
            String sRecordID, 
            String sSubType, 
            Recordset rsOld, 
            Recordset rsNew, 
            String sUserName)
        {
            string sFields = "";

            return gbWriteChangeLogChange(oClientInfo, sEntity, sRecordID, sSubType,
                    rsOld, rsNew, sUserName, ref sFields);
        }

        /// <summary>
        /// Compares the current rows of rsOld and rsNew and logs only the fields whose values
        /// differ. On return sFields holds the changed field names joined by "$;$", or stays empty
        /// when nothing changed or either recordset is at EOF. Only fields present in rsOld are
        /// checked, because the loop runs over rsOld and looks up the same name in rsNew.
        /// </summary>
        public static bool gbWriteChangeLogChange(
            ClientInfo oClientInfo, 
            String sEntity, 
            String sRecordID, 
            String sSubType, 
            Recordset rsOld, 
            Recordset rsNew, 
            String sUserName, 
            ref string sFields)
        {
            sFields = string.Empty;
            string sValueOld = "";
            string sValueNew = "";
            String sFieldName;
            String sByteVal;
            String sByteValNew;

            if (rsOld.EOF || rsNew.EOF)
                return true;

            foreach (Field oFld in rsOld.Fields)
            {
                sFieldName = oFld.Name;

                sByteVal = oFld.sValue;
                sByteValNew = DataTypeFunctions.gsCStr(rsNew.get_Item(sFieldName).sValue);
                // Null is turned into "", so null compared with an empty string does not count as
                // a change.
                if (sByteVal == null)
                    sByteVal = "";
                if (sByteValNew == null)
                    sByteValNew = "";

                // ChangeUser and ChangeDate are skipped because they would differ on every save.
                // For example, old Name="A", Qty="1" and new Name="B", Qty="1" yield sFields
                // "Name", old value "A" and new value "B".
                if (!(sFieldName == "ChangeUser" || sFieldName == "ChangeDate"))
                {
                    if (sByteVal != sByteValNew)
                    {
                        sFields = sFields + "$;$" + sFieldName;
                        sValueOld = sValueOld + "$;$" + sByteVal;
                        sValueNew = sValueNew + "$;$" + sByteValNew;
                    }
                }
            }

            if (Sys.Data.Extensions.bIsNullOrEmpty(sFields))
                return true;

            sFields = Mid(sFields, 4);
            sValueOld = Mid(sValueOld, 4);
            sValueNew = Mid(sValueNew, 4);
            // Passes the user name on and leaves the table name null through the eight-argument
            // overload.
            return gbWriteChangeLogChange(oClientInfo, sEntity, sRecordID, sSubType, sFields, sValueOld, sValueNew, sUserName);
        }

        /// <summary>
        /// Passes an empty user name to the DynamicObject comparison below.
        /// </summary>
        public static bool gbWriteChangeLogChange(
            ClientInfo oClientInfo, 
            String sEntity, 
            String sRecordID, 
            String sSubType, 
            DynamicObject oDynOld, 
            DynamicObject oDynNew)
        {
            return gbWriteChangeLogChange(oClientInfo, sEntity, sRecordID, sSubType, oDynOld, oDynNew, "");
        }

        /// <summary>
        /// Compares properties by name and iterates over oDynNew, so a property present only in
        /// oDynOld is ignored. A property missing from oDynOld reads as "" through the default of
        /// get_sProp, so a new Price of "5" with no old Price is logged as a change from "" to "5".
        /// </summary>
        public static bool gbWriteChangeLogChange(
            ClientInfo oClientInfo, 
            String sEntity, 
            String sRecordID, 
            String sSubType, 
            DynamicObject oDynOld, 
            DynamicObject oDynNew, 
            String sUserName)
        {
            string sFields = "";
            string sValueOld = "";
            string sValueNew = "";

            string sPropName, sByteVal, sByteValNew;
            DynamicObjectProperty prop;
            int i;

            for (i = 0; i <= oDynNew.lPropertyCount - 1; i++)
            {
                prop = oDynNew.get_oProperty(i);
                sPropName = prop.sName;
                sByteVal = oDynOld.get_sProp(sPropName, "");
                sByteValNew = oDynNew.get_sProp(sPropName, "");
                if (!(sPropName == "ChangeUser" || sPropName == "ChangeDate"))
                {
                    if (sByteVal != sByteValNew)
                    {
                        sFields = sFields + "$;$" + sPropName;
                        sValueOld = sValueOld + "$;$" + sByteVal;
                        sValueNew = sValueNew + "$;$" + sByteValNew;
                    }
                }
            }

            if (Sys.Data.Extensions.bIsNullOrEmpty(sFields))
                return true;

            sFields = Mid(sFields, 4);
            sValueOld = Mid(sValueOld, 4);
            sValueNew = Mid(sValueNew, 4);
            return gbWriteChangeLogChange(oClientInfo, sEntity, sRecordID, sSubType, sFields, sValueOld, sValueNew, sUserName);
        }

        /// ----------------------------------------------------------------------------
        /// Prozedur: mlGetFieldNameLen
        /// Beschreibung: Ermittelt die maximale Länge des Feldnamen
        /// Parameter: 
        /// oClientInfo -> Client-Info 
        /// Rückgabe:
        /// Die maximale Länge des Feldnamens in tsChangeLogvalues.
        /// ----------------------------------------------------------------------------
        internal static int mlGetFieldNameLen(ClientInfo oClientInfo)
        {
            int lMaxLen;
            Recordset rsRecordSet;

            // Welchen Längenwert verwenden?			
            lMaxLen = oClientInfo.oSessionCache.glGetValue(
                "Base", 
                "ChangeLog", 
                "FieldNameLen", 0);
            if (lMaxLen > 0)
                return lMaxLen;

            // The filter "1=2" matches no rows, so the query returns only column metadata, whose
            // Size gives the declared width of FieldName.
            rsRecordSet = DataMethods.grsGetDBRecordset(
                oClientInfo, 
                "FieldName", 
                "tsChangeLogValues", 
                "1=2");
            lMaxLen = rsRecordSet.get_Item(0).Size;
            // The length is stored in the session cache, so later writes within the session skip
            // the metadata query.
            oClientInfo.oSessionCache.gbSetValue(
                "Base", 
                "ChangeLog", 
                "FieldNameLen", 
                lMaxLen);

            return lMaxLen;
        }

        /// ----------------------------------------------------------------------------
        /// Prozedur: mlGetFieldValueLen
        /// Beschreibung: Ermittelt die maximale Länge des Feldinhaltes
        /// Parameter: 
        /// oClientInfo -> Client-Info 
        /// Rückgabe:
        /// Die maximale Länge des Feldinhaltes in tsChangeLogValues.
        /// ----------------------------------------------------------------------------
        internal static int mlGetFieldValueLen(ClientInfo oClientInfo)
        {
            int lMaxLen;
            Recordset rsRecordSet;

            // Welchen Längenwert verwenden?			
            lMaxLen = oClientInfo.oSessionCache.glGetValue(
                "Base", 
                "ChangeLog", 
                "FieldValueLen", 0);
            if (lMaxLen > 0)
                return lMaxLen;

            // As with the name length, "1=2" returns no rows and only the column metadata is used.
            rsRecordSet = DataMethods.grsGetDBRecordset(
                oClientInfo, 
                "ValueOld", 
                "tsChangeLogValues", 
                "1=2");
            lMaxLen = rsRecordSet.get_Item(0).Size;

            // SQL server sets this to -1, but we want an actual number
            if (lMaxLen < 0)
                lMaxLen = 65535;

            // When the size is negative the cached value is 65535, so Left cuts longer values at
            // that many characters.
            oClientInfo.oSessionCache.gbSetValue(
                "Base", 
                "ChangeLog", 
                "FieldValueLen", 
                lMaxLen);

            return lMaxLen;
        }
    }
}
