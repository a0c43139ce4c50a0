/*
 * Writes the import template dialog to tdImportTemplates. With a record ID it builds and runs an
 * UPDATE from the old and new XML values; without one it builds an INSERT with a freshly allocated
 * TemplateID. Both expressions come from the same table design file. After an insert with a
 * nonzero copy source, the source template's field rows and field transformations are copied to
 * the new template.
 */
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using System;
namespace dorrador.BusinessTasks.Base.Updates.Components
{
    /// <summary>Insert Update Class ImportTemplates</summary>
    internal class ImportTemplates : IBaseUpdate
    {
        public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
        {
            string sTable = "tdImportTemplates";
            // Table design file that gbBuildUpdateExpression and gbBuildInsertExpression use to
            // map XML values to columns.
            string sFilesName = oUpdate.sAppPath + "/ie50/manufacturing/basedata/FastComponent/BaseImport/Templates/tableFileDesign.xml";
            string sFields = string.Empty;
            string sUpdate = string.Empty;
            string sError = string.Empty;
            var sRecordID = oUpdate.sRecordID;
            if (sRecordID.bIsNotNullOrEmpty())
            {
                if (!TableDefFunctions.gbBuildUpdateExpression(oClientInfo, oUpdate.sXmlOrigValues, oUpdate.sXmlNewValues,
                    sFilesName, ref sUpdate, ref sError))
                {
                    sError = BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, sTable, sError);
                    oClientInfo.oErrors.bAdd(0, sError);
                    return false;
                }

                // Change stamps are appended only when some column actually changed, so an
                // unchanged dialog runs no UPDATE and the method returns true without a reload.
                if (sUpdate.bIsNotNullOrEmpty())
                {
                    sUpdate += ", ChangeDate=" + DataTools.gsDateTime2Sql(DateTime.Now);
                    sUpdate += ", ChangeUser=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
                }
                if (sUpdate.bIsNotNullOrEmpty())
                {
                    // The update must touch exactly one row, keyed by the integer TemplateID; zero
                    // or several rows return false without adding an error.
                    if (sUpdate.bIsNotNullOrEmpty() && DataMethods2.glDBUpdate(oClientInfo, sTable, sUpdate, "TemplateID=" + DataTypeFunctions.glCInt(sRecordID)) == 1)
                        oUpdate.bReload = true;
                    else
                        return false;
                }
            }
            else
            {
                string sInsertFields = string.Empty;
                string sInsertValues = string.Empty;
                if (!TableDefFunctions.gbBuildInsertExpression(oClientInfo, oUpdate.sXmlNewValues, sFilesName, ref sInsertFields, ref sInsertValues, ref sError))
                {
                    sError = BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, sTable, sError);
                    oClientInfo.oErrors.bAdd(0, sError);
                    return false;
                }
                // An empty field list inserts nothing and still returns true.
                if (sInsertFields.bIsNotNullOrEmpty())
                {
                    // InStr returns 0 when the column name is absent, so creation stamps are added
                    // only if the dialog did not supply them; e.g. fields "Name,CreationDate" gain
                    // only ",CreationUser".
                    if (StringFunctions.InStr(1, sInsertFields, "CreationDate", true) == 0)
                    {
                        sInsertFields += ",CreationDate";
                        sInsertValues += "," + DataTools.gsDateTime2Sql(DateTime.Now);
                    }
                    if (StringFunctions.InStr(1, sInsertFields, "CreationUser", true) == 0)
                    {
                        sInsertFields += ",CreationUser";
                        sInsertValues += "," + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
                    }
                    // The key is allocated here rather than taken from the dialog, prepended to
                    // the column and value lists, and then returned as sNewRecordID.
                    int lPosID = RecordID.glGetNextRecordID(oClientInfo, sTable);
                    sUpdate = "INSERT INTO " + sTable + " (TemplateID," + sInsertFields + ")VALUES (" + lPosID + "," + sInsertValues + ")";
                    if (DataMethods2.glDBExecute(oClientInfo, sUpdate) == 1)
                    {
                        oUpdate.sNewRecordID = lPosID.ToString();
                        oUpdate.bReload = true;
                        //If Vorlage (CopySourceID) kopieren
                        if (oUpdate.sCopySourceID != null)
                        {
                            var lSourceID = DataTypeFunctions.glCInt(oUpdate.sCopySourceID);
                            // A copy source that converts to 0 skips copying; the copy results do
                            // not change the returned value.
                            if (lSourceID != 0)
                            {
                                mbCopyTemplateFields(oClientInfo, lPosID, lSourceID);
                                mbCopyFieldTransformation(oClientInfo, lPosID, lSourceID);
                            }
                        }
                    }
                    else
                    {
                        oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Daten");
                        return false;
                    }
                }
            }
            return true;
        }

        private bool mbCopyTemplateFields(ClientInfo oClientInfo, int lNewTemplateID, int lSourceTemplateID)
        {
            var sb = new System.Text.StringBuilder();
            sb.Append("INSERT INTO tdImportTemplateFields (FieldName,OrderIndex,TemplateID,TemplatePosID) ");
            sb.Append("SELECT FieldName,OrderIndex,");
            sb.Append(lNewTemplateID);
            sb.Append(",@PosID");
            sb.Append(" FROM tdImportTemplateFields f WHERE f.TemplatePosID=@TemplatePosID");
            var sUpdate = sb.ToString();
            var fRS = DataMethods.gfrsGetFastRecordset(oClientInfo, "TemplatePosID", "tdImportTemplateFields",
                "TemplateID="+ lSourceTemplateID);
            while (!fRS.EOF)
            {
                var oQP = new QueryParams("TemplatePosID", fRS[0].lValue);
                oQP.AddParamInt("PosID", RecordID.glGetNextRecordID(oClientInfo, "tdImportTemplateFields"));
                DataMethods2.glDBExecutePQ(oClientInfo, sUpdate, oQP);
                fRS.MoveNext();
            }
            return true;
        }

        /// <summary>
        /// Copies all transformation rows of the source template in one INSERT...SELECT, rewriting
        /// TemplateID to the new one.
        /// </summary>
        private void mbCopyFieldTransformation(ClientInfo oClientInfo, int lNewTemplateID, int lSourceTemplateID)
        {
            try
            {
                // Skips the copy when the new template already has transformation rows, so a
                // repeated call does not duplicate them.
                if (!DataMethods.gbDBExists(oClientInfo, "1", "tdImportComponentFieldTransformation", "TemplateID=" + lNewTemplateID))
                {
                    var sSQL = new FastString();
                    sSQL.bAppend("INSERT INTO tdImportComponentFieldTransformation (Field,Source,Destination,TemplateID)");
                    sSQL.bAppend(" SELECT Field,Source,Destination,");
                    sSQL.bAppend(lNewTemplateID);
                    sSQL.bAppend(" AS TemplateID");
                    sSQL.bAppend(" FROM tdImportComponentFieldTransformation WHERE TemplateID=");
                    sSQL.bAppend(lSourceTemplateID);
                    DataMethods2.glDBExecute(oClientInfo, sSQL.sString);
                }

            }
            catch (Exception ex)
            {
                // Failures are only logged as a system event, not added to oErrors, so the
                // caller's result is unaffected.
                oClientInfo.LogSysEvent(ex.Message);
            }
        }
    }
}
