/*
 * Saves an import template in tdImportTemplates from the form's XML and, for a copy, also
 * duplicates its field rows and tax codes. A non-empty sRecordID selects the update path. There a
 * SET expression is built from the original and new values against an XML table definition,
 * stamped with ChangeDate and ChangeUser, and applied by TemplateID. Otherwise the insert path
 * builds column and value lists, adds the creation stamps when they are absent, draws a new
 * TemplateID and inserts. After a successful insert, sNewRecordID and bReload are set before the
 * copy helpers run with the source template ID.
 */
using System;
using System.ComponentModel;

using Sys = dorrador.Sys;
using BusinessTasks = dorrador.BusinessTasks;

namespace dorrador.BusinessTasks.Base.Updates.Accounting
{    
    /// <summary>
    /// Implements the basic logic for Import Templates base data
    /// </summary>
    public class ImportTemplates : BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        public bool gbBaseUpdate(dorrador.Sys.Data.ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {            
            string recordID = oUpdate.sRecordID;
            string tableID = "tdImportTemplates";            
            // sTableName is the path of an XML table definition below the application path, not a
            // database table; both expression builders read the column set from it.
            string sTableName = oUpdate.sAppPath + "/ie50/accounting/Import/ImportBankRecords/ImportTemplate/tableFileDesign.xml";
            string sErrorText = string.Empty;
            string sExpression = string.Empty;
                       
            if (Sys.Data.Extensions.bIsNotNullOrEmpty(recordID))
            {
                // On failure, the builder's message is wrapped by gsGetUpdateErrorMessage for
                // tdImportTemplates and reported, and the save fails.
                if (!dorrador.Sys.Main.TableDefFunctions.gbBuildUpdateExpression(oClientInfo, oUpdate.sXmlOrigValues, oUpdate.sXmlNewValues, sTableName, ref sExpression, ref sErrorText,true,-1))
                {
                    sErrorText = BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, tableID, sErrorText);
                    oClientInfo.oErrors.bAdd(0, sErrorText, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }
                // An empty expression means no column changed, so no stamp is added, no update
                // runs, and the method still returns true.
                if (Sys.Data.Extensions.bIsNotNullOrEmpty(sExpression))
                {
                    sExpression = sExpression + ", ChangeDate=" + Sys.Data.DataTools.gsDateTime2Sql(System.DateTime.Now);
                    sExpression = sExpression + ", ChangeUser=" + Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
                }
                if (Sys.Data.Extensions.bIsNotNullOrEmpty(sExpression))
                {
                    // Exactly one updated row counts as success; zero or several return false
                    // without adding an error here.
                    if (Sys.Data.DataMethods2.glDBUpdate(oClientInfo, tableID, sExpression, "TemplateID=" + Sys.Tools.DataTypeFunctions.glCInt(recordID)) == 1) oUpdate.bReload = true; else return false;
                }
            }
            else
            {
                string sInto = string.Empty, sValues = string.Empty;
                if (!dorrador.Sys.Main.TableDefFunctions.gbBuildInsertExpression(oClientInfo, oUpdate.sXmlNewValues, sTableName, ref sInto, ref sValues, ref sErrorText,true,-1))
                {
                    sErrorText = BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, tableID, sErrorText);
                    oClientInfo.oErrors.bAdd(0, sErrorText, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }
                if (Sys.Data.Extensions.bIsNotNullOrEmpty(sInto))
                {
                    // InStr returns 0 when the column is not yet in the list, so a creation stamp
                    // is appended only when the table definition did not supply it, keeping each
                    // column once in the INSERT.
                    if (Sys.Tools.StringFunctions.InStr(1, sInto, "CreationDate", true) == 0)
                    {
                        sInto += ",CreationDate"; sValues = sValues + "," + Sys.Data.DataTools.gsDateTime2Sql(DateTime.Now);
                    }
                    if (Sys.Tools.StringFunctions.InStr(1, sInto, "CreationUser", true) == 0)
                    {
                        sInto += ",CreationUser"; sValues = sValues + "," + Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
                    }
                }
                if (!String.IsNullOrEmpty(sInto))
                {
                    // The new TemplateID is drawn only when there is something to insert.
                    int recordId = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdImportTemplates");
                    sExpression = "INSERT INTO " + tableID + " (TemplateID," + sInto + ")VALUES (" + recordId + "," + sValues + ")";
                    // Only one inserted row counts as success; the new ID is then passed back so
                    // the caller can reload the record.
                    if (Sys.Data.DataMethods2.glDBExecute(oClientInfo, sExpression) == 1)
                    {
                        oUpdate.sNewRecordID = recordId.ToString();

                        oUpdate.bReload = true;

                        if (oUpdate.sCopySourceID!=null)
                        {
                            int lSourceTemplateID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(oUpdate.sCopySourceID);
                            // A zero source ID skips both copies. Fields are copied before tax
                            // codes, and neither result affects the return value.
                            if (lSourceTemplateID != 0)
                            {
                                mbCopyTemplateFields(oClientInfo, recordId, lSourceTemplateID);
                                mbCopyTaxCodes(oClientInfo, recordId, lSourceTemplateID);
                            }                                
                        }
                    }
                    else return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Copies all tax code rows of the source template in one INSERT ... SELECT, replacing
        /// BookingTemplateID with the new ID; source 7 and new 12 duplicate every row with
        /// BookingTemplateID=7 as 12. The copy is skipped when the new template already has tax
        /// codes, and an exception is logged through LogSysEvent instead of being raised.
        /// </summary>
        private void mbCopyTaxCodes(Sys.Data.ClientInfo oClientInfo, int lNewTemplateID, int lSourceTemplateID)
        {
            Sys.Tools.FastString osSQL = new Sys.Tools.FastString();
           
                osSQL.bAppend("INSERT INTO tdBookingImportTaxCodes (Code,Description,TaxKey,DivisionNr,BookingTemplateID)");
                osSQL.bAppend(" SELECT Code,Description,TaxKey,DivisionNr,");
                osSQL.bAppend(lNewTemplateID);
                osSQL.bAppend(" as BookingTemplateID");
                osSQL.bAppend(" FROM tdBookingImportTaxCodes WHERE BookingTemplateID=");
                osSQL.bAppend(lSourceTemplateID);

            try
            {
                if(!Sys.Data.DataMethods.gbDBExists(oClientInfo, "1", "tdBookingImportTaxCodes", "BookingTemplateID=" + lNewTemplateID.ToString(), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                Sys.Data.DataMethods2.glDBExecute(oClientInfo, osSQL.sString);
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.Message);
            }
        }

        /// <summary>
        /// Copies field rows one by one, because each copy needs its own TemplatePosID from the
        /// generator. The SQL is built once with a {0} placeholder for that ID and ends with the
        /// TemplatePosID filter, to which each source ID is appended. For example, new template 12,
        /// new ID 301 and source 88 give "SELECT FieldName,OrderIndex,12,301 ... WHERE
        /// f.TemplatePosID=88". The method returns true in every case.
        /// </summary>
        private bool mbCopyTemplateFields(dorrador.Sys.Data.ClientInfo oClientInfo, int lNewTemplateID, int lSourceTemplateID)
        {
            string sTableName;
            string sPrimaryKey;
            string sCondition;
            string sSQLStr;
            dorrador.Sys.Tools.FastString osSQLFormat = new Sys.Tools.FastString();
            sPrimaryKey = "TemplatePosID";
            sTableName = "tdImportTemplateFields";
            sCondition = "TemplateID=" + lSourceTemplateID.ToString();

            osSQLFormat.bAppend("INSERT INTO ");
            osSQLFormat.bAppend(sTableName);
            osSQLFormat.bAppend(" (FieldName,OrderIndex,TemplateID,TemplatePosID) ");
            osSQLFormat.bAppend("SELECT FieldName,OrderIndex,");
            osSQLFormat.bAppend(lNewTemplateID);
            osSQLFormat.bAppend(",");
            osSQLFormat.bAppend("{0}");
            osSQLFormat.bAppend(" FROM tdImportTemplateFields f WHERE f.TemplatePosID=");

            Sys.Data.FastRecordset frsFields = Sys.Data.DataMethods.gfrsGetFastRecordset(oClientInfo, sPrimaryKey, sTableName, sCondition, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!frsFields.EOF)
            {
                int lNewPosID = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, sTableName);
                sSQLStr = string.Format(osSQLFormat.sString, lNewPosID);
                Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSQLStr + frsFields[0].lValue);
                frsFields.MoveNext();
            }
            return true;
        }
    }
}
