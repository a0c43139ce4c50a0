/*
 * Copies the child rows of an existing data view (its fields, references and clauses) to a newly
 * saved data view, whose name arrives as the new record ID. The source name comes from the
 * txtOrigDataViewName node of the new-values XML, and without it nothing is copied. Each of the
 * three tables goes through mbCopyRecordset, which reads the source view's rows, renames them to
 * the new view and inserts them one by one.
 */
using System.Collections.Generic;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Base.Updates.BaseData
{
    /// <summary>
    /// Kopiert Felder, Referenzen und Clauses der Original-DV in die neue DV
    /// </summary>
    public class DataViewTables : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        #region Public Methods

        public bool gbBaseUpdate(ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            string sNewDataViewName = string.Empty;
            XmlDocument oXml = new XmlDocument();
            string sOrigDataViewName = string.Empty;

            // Bereitstellung Infos
            if (!oXml.loadXML(oUpdate.sXmlNewValues))
            {
                BasicFunctions.LogSysEvent(oXml.parseError.reason, "dorrador", wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "XML konnte nicht gelesen werden!"));
                return false;
            }

            if (!(oXml.selectSingleNode("//txtOrigDataViewName") == null)) sOrigDataViewName = oXml.selectSingleNode("//txtOrigDataViewName").text;
            // The new view name is trimmed so that it matches the stored name in the copied rows.
            sNewDataViewName = StringFunctions.Trim(oUpdate.sNewRecordID);

            // Stopp: Orginal DV nicht vorhanden!
            if (string.IsNullOrEmpty(sOrigDataViewName) ) { return true; }

            // Fall 1: Kopieren aus Standard DV
            mbCopyRecordset(oClientInfo, "tsDataViewFields", "DataViewName", sNewDataViewName, sOrigDataViewName);
            // The results of the three copies are not combined. The method returns true once all
            // three have run.
            mbCopyRecordset(oClientInfo, "tsDataViewReferences", "DataViewName", sNewDataViewName, sOrigDataViewName);
            mbCopyRecordset(oClientInfo, "tsDataViewClauses", "DataViewName", sNewDataViewName, sOrigDataViewName);

            return true;
        }

        #endregion Public Methods

        #region Private Methods

        /// <summary>
        /// Selects every row of sCopyTable whose sDataViewField equals the original name. For each
        /// row it overwrites that field with the new name in the recordset, builds an INSERT from
        /// the row's current values and executes it. All other columns are copied as they stand. An
        /// empty selection ends the loop at once, and the method returns true in every case.
        /// </summary>
        private bool mbCopyRecordset(ClientInfo oClientInfo, string sCopyTable, string sDataViewField, string sNewDataViewName, string sOrigDataViewName)
        {
            Recordset oRecordset = null;
            string sSql = string.Empty;
            // Copy-Recordset
            oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "*", sCopyTable, sDataViewField + "=" + DataTools.gsStr2Sql(sOrigDataViewName), string.Empty, string.Empty, wfEnumDataSources.wfDataSourceData);
            while (!oRecordset.EOF)
            {
                // The name is changed only in the in-memory row before the insert is built, so the
                // source view's rows are left untouched.
                oRecordset[sDataViewField].Value = sNewDataViewName;
                sSql = DataTools.gsGetInsertStmt(oRecordset, sCopyTable);
                DataMethods2.glDBExecute(oClientInfo, sSql, wfEnumDataSources.wfDataSourceData);
                oRecordset.MoveNext();
            }

            oRecordset.Close();

            return true;
        }


        #endregion Private Methods
    }
}
