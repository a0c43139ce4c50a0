/*
 * Validates a reminder level from the update's new-values XML and saves it to tdReminderLevels.
 * The level number must be numeric and at least 1. It must also be unique among levels of the same
 * reminder condition and within that condition's MaxReminderLevel when the maximum is above zero.
 * Each failed check adds a translated message to oClientInfo.oErrors and returns false. Existing
 * levels are updated from an expression built from the original and new XML. New levels get the
 * next record ID, and when they are copied from another level, that level's tdReminderTexts rows
 * are duplicated under the new ID.
 */
using System;

using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Base.Updates.BaseData
{
    public class ReminderLevels : IBaseUpdate
    {
        public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
        {
            string xml = oUpdate.sXmlNewValues;
            string recordId = oUpdate.sRecordID;
            string newRecordId;

            string wherecondition;
            int maxreminderlevel = 0;
            string errorMessage = "";

            string sqlupdatestmt = "";
            string sqlinsertstmt = "";
            string recordValues = "";
            string sSQL = "";
            string sXmlDefPath;

            // The table definition at this path determines which fields the update and insert
            // expressions below contain.
            sXmlDefPath = oUpdate.sAppPath + "/ie50/Accounting/Base/Reminder/TableReminderLevels.xml";
            string strLevelNumber = XmlFunctions.gsGetXMLText(xml, "txtLevelNumber");
            string strReminderCondition = XmlFunctions.gsGetXMLText(xml, "cboReminderCondition");

            // With no level number supplied, all checks are skipped and the save goes ahead.
            if (strLevelNumber.bIsNotNullOrEmpty())
            {
                if (!DataTypeFunctions.IsNumeric(strLevelNumber))
                {
                    errorMessage = Dictionary.gsTranslate(oClientInfo, "Als Mahnstufen sind nur Ziffern zugelassen");
                    oClientInfo.oErrors.bAdd(0, errorMessage);
                    return false;
                }

                // Korrektur Bankstandard, z.B. Mahnstufe 01
                strLevelNumber = DataTypeFunctions.glCInt(strLevelNumber).ToString();
                // Catches numeric input such as 0 or negative values that passed the IsNumeric
                // check.
                if (DataTypeFunctions.glCInt(strLevelNumber) < 1)
                {
                    errorMessage = Dictionary.gsTranslate(oClientInfo, "Als Mahnstufen sind nur Ziffern zugelassen");
                    oClientInfo.oErrors.bAdd(0, errorMessage);
                    return false;
                }

                if (strReminderCondition.bIsNotNullOrEmpty())
                {
                    // Uniqueness holds per condition: level 2 under condition 3 conflicts only
                    // with another level 2 under condition 3.
                    wherecondition = "LevelNumber=" + DataTypeFunctions.glCInt(strLevelNumber) + " AND ReminderCondition=" + DataTypeFunctions.glCInt(strReminderCondition);
                    if (recordId.bIsNotNullOrEmpty())
                        wherecondition = wherecondition + " AND LevelId <>" + DataTypeFunctions.glCInt(recordId);
                    if (DataMethods.gbDBExists(oClientInfo, "LevelNumber", "tdReminderLevels", wherecondition, PublicEnums.wfEnumDataSources.wfDataSourceData))
                    {
                        errorMessage = Dictionary.gsTranslate(oClientInfo, "Die $1 ist bereits vergeben, bitte wählen Sie eine andere.").Replace("$1", Dictionary.gsGetDBFieldDescription(oClientInfo, "LevelNumber", oClientInfo.oClientProperties.sCurrentLanguage, "tdReminderLevels"));
                        oClientInfo.oErrors.bAdd(0, errorMessage);
                        return false;
                    }
                    maxreminderlevel = DataMethods.glGetDBValue(oClientInfo, "MaxReminderLevel", "tdReminderConditions", "ConditionId=" + DataTypeFunctions.glCInt(strReminderCondition));
                    // A maximum of zero leaves the level unlimited; with a maximum of 3, level 4
                    // is rejected.
                    if (maxreminderlevel > 0 && DataTypeFunctions.glCInt(strLevelNumber) > maxreminderlevel)
                    {
                        errorMessage = Dictionary.gsTranslate(oClientInfo, "Bei dieser Mahnkondition sind max. $1 Mahnstufen zugelassen.").Replace("$1", maxreminderlevel.gsCStr());
                        oClientInfo.oErrors.bAdd(0, errorMessage);
                        return false;
                    }
                }
            }

            // existing record
            if (recordId.bIsNotNullOrEmpty())
            {
                if (!TableDefFunctions.gbBuildUpdateExpression(oClientInfo, oUpdate.sXmlOrigValues, oUpdate.sXmlNewValues, sXmlDefPath, ref sqlupdatestmt, ref errorMessage,true))
                {
                    oClientInfo.oErrors.bAdd(0, errorMessage);
                    return false;
                }
                // An empty expression skips the database write and still returns true.
                if (sqlupdatestmt.bIsNotNullOrEmpty())
                {
                    // The update must affect exactly one row; otherwise false is returned without
                    // adding an error message.
                    if (!(DataMethods2.glDBUpdate(oClientInfo, "tdReminderLevels", sqlupdatestmt, "LevelID=" + DataTypeFunctions.glCInt(recordId)) == 1))
                        return false;
                }
            }
            else // new record
            {
                if (!TableDefFunctions.gbBuildInsertExpression(oClientInfo, oUpdate.sXmlNewValues, sXmlDefPath, ref sqlinsertstmt, ref recordValues, ref errorMessage, true))
                {
                    oClientInfo.oErrors.bAdd(0, errorMessage);
                    return false;
                }
                if (sqlinsertstmt.bIsNotNullOrEmpty())
                {
                    // The key is fetched from RecordID before the insert and written into LevelID
                    // explicitly.
                    newRecordId = RecordID.glGetNextRecordID(oClientInfo, "tdReminderLevels").gsCStr();
                    sSQL = $"INSERT INTO tdReminderLevels(LevelID,{sqlinsertstmt})VALUES ({newRecordId},{recordValues})";
                    // sNewRecordID is set only after exactly one row was inserted, so the text
                    // copy below and the caller see the new ID.
                    if (DataMethods2.glDBExecute(oClientInfo, sSQL) == 1)
                        oUpdate.sNewRecordID = newRecordId;
                    else
                        return false;

                    // Copy reminder texts
                    if (!string.IsNullOrEmpty(oUpdate.sCopySourceID))
                    {
                        // All columns of the source level's texts are loaded so each row can be
                        // re-inserted as a whole.
                        Recordset rsReminderTexts = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdReminderTexts", $"LevelId={DataTypeFunctions.glCInt(oUpdate.sCopySourceID)}", "", "");
                        if (!rsReminderTexts.BOF)
                        {
                            rsReminderTexts.MoveFirst();
                            while (!rsReminderTexts.EOF)
                            {
                                // Only LevelId is changed in the loaded row, so the generated
                                // INSERT files the text under the new level and keeps its other
                                // columns.
                                rsReminderTexts["LevelId"].Value = newRecordId;
                                recordValues = DataTools.gsGetInsertStmt(rsReminderTexts, "tdReminderTexts");
                                DataMethods2.glDBExecute(oClientInfo, recordValues);
                                rsReminderTexts.MoveNext();
                            }
                        }
                    }
                }
            }

            return true;
        }
    }
}
