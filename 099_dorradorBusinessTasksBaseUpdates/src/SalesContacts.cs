/*
 * Creates or updates a row in tdSalesContacts from the dialog's original and new XML values, with
 * the column mapping taken from the TableSalesContacts.xml table definition under the application
 * path. A non-empty sRecordID selects the update path: the update expression is built from both
 * value sets, stamped with ChangeDate/ChangeUser, and applied to that ContactID. Otherwise an
 * insert is built, creation stamps are added if missing, a new ContactID is allocated, and it is
 * returned through sNewRecordID. Both paths then store ContactDate as the combination of the
 * separate date and time fields. Whenever columns are written, bReload is set on oUpdate.
 */
using System;
using System.Collections.Generic;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Base.Updates.Marketing
{
    public class SalesContacts : IBaseUpdate
    {
        #region IBaseUpdate Member

        public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
        {
            string sErrorCode = "";
            string sUpdateExpression = "";
            string sInsertFields = "";
            string sInsertValues = "";
            string sDataset;

            XmlDocument oX = new XmlDocument();
            // Both documents are parsed only to reject malformed XML; the raw strings taken below
            // are what get passed to the table-definition functions.
            if (!oX.loadXML(oUpdate.sXmlNewValues))
            {
                oClientInfo.LogSysEvent("Attributes: error parsing New-Values: " + oX.parseError.reason);
                return false;
            }

            // org values
            XmlDocument oXOrg = new XmlDocument();
            if (!oXOrg.loadXML(oUpdate.sXmlOrigValues))
            {
                oClientInfo.LogSysEvent("Attributes: error parsing Org-Values: " + oXOrg.parseError.reason);
                return false;
            }

            string sXmlNew = oUpdate.sXmlNewValues;
            string sXmlOrg = oUpdate.sXmlOrigValues;

            
            if (oUpdate.sRecordID.bIsNotNullOrEmpty())
            {
                // The table definition decides which fields are compared and how they map to
                // columns; an empty expression means the row update is skipped.
                if (!TableDefFunctions.gbBuildUpdateExpression(oClientInfo, sXmlOrg, sXmlNew,
                    oUpdate.sAppPath + "\\ie50\\CRM\\Sales\\TableSalesContacts.xml", ref sUpdateExpression, ref sErrorCode))
                {
                    // The raw error code is mapped to a table-specific message and translated
                    // before it is added to the client's errors.
                    sErrorCode = BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, "tdSalesContacts", sErrorCode);
                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, sErrorCode));
                    return false;
                }

                // The audit columns are appended only when at least one field produced an update
                // term.
                if (sUpdateExpression.bIsNotNullOrEmpty())
                {
                    sUpdateExpression = sUpdateExpression + ", ChangeDate=" + DataTools.gsDateTime2Sql(System.DateTime.Now);
                    sUpdateExpression = sUpdateExpression + ", ChangeUser=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
                    oUpdate.bReload = true;
                }
                if (sUpdateExpression.bIsNotNullOrEmpty())
                {
                    // Anything other than exactly one affected row counts as failure, and
                    // ContactDate is then left unchanged.
                    if (DataMethods2.glDBUpdate(oClientInfo, "tdSalesContacts", sUpdateExpression, "ContactID=" + DataTypeFunctions.glCInt(oUpdate.sRecordID)) != 1)
                        return false;
                }

                // update contact date
                System.DateTime tXmlOrgTime = DataTypeFunctions.gdtTime(XmlFunctions.gsGetXMLText(sXmlOrg, "txtContactDateTime", ""));
                System.DateTime tXmlNewTime = DataTypeFunctions.gdtTime(XmlFunctions.gsGetXMLText(sXmlNew, "txtContactDateTime", ""));
                // ContactDate is also rewritten when only the time field changed. That change
                // would not show in the expression, so the two times are compared by their short
                // time strings.
                if (sUpdateExpression.bIsNotNullOrEmpty() || (tXmlOrgTime.ToShortTimeString() != tXmlNewTime.ToShortTimeString()))
                {
                    // Despite its name, tXmlOrgDate is read from the new values. Its short date, a
                    // space, and the new short time are joined and parsed again into one DateTime.
                    System.DateTime tXmlOrgDate = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sXmlNew, "txtContactDate", ""));
                    System.DateTime tContactDate = DataTypeFunctions.gdtCDate(
                        tXmlOrgDate.ToShortDateString() + " " + tXmlNewTime.ToShortTimeString());
                    // ContactDate is written only if gbDate accepts the combined value, and the
                    // result of this update is not checked.
                    if (DataTypeFunctions.gbDate(tContactDate))
                        DataMethods2.glDBUpdate(oClientInfo, "tdSalesContacts",
                                "ContactDate=" + tContactDate.gs2Sql(true),
                                "ContactID=" + DataTypeFunctions.glCInt(oUpdate.sRecordID));
                }
            }
            else
            {
                // create
                if (!TableDefFunctions.gbBuildInsertExpression(oClientInfo, sXmlNew, oUpdate.sAppPath + "\\ie50\\CRM\\Sales\\TableSalesContacts.xml",
                    ref sInsertFields, ref sInsertValues, ref sErrorCode))
                {
                    sErrorCode = BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, "tdSalesContacts", sErrorCode);
                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, sErrorCode));
                    return false;
                }

                if (sInsertFields.bIsNotNullOrEmpty())
                {
                    // The creation stamps are added only when the table definition did not already
                    // produce these columns.
                    if (StringFunctions.InStr(1, sInsertFields, "CreationDate", true) == 0)
                    {
                        // add server date 
                        sInsertFields = sInsertFields + ",CreationDate";
                        sInsertValues = sInsertValues + "," +
                                        DataTools.gsDateTime2Sql(System.DateTime.Now);
                    }
                    if (StringFunctions.InStr(1, sInsertFields, "CreationUser", true) == 0)
                    {
                        sInsertFields = sInsertFields + ",CreationUser";
                        sInsertValues = sInsertValues + "," + 
                            DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
                    }
                    // bReload is set only when there is something to insert.
                    oUpdate.bReload = true;
                }

                if (sInsertFields.bIsNotNullOrEmpty())
                {
                    // A fresh ID from RecordID.glGetNextRecordID becomes the first column, so
                    // ContactID never comes from the dialog values.
                    string sID = DataTypeFunctions.gsCStr(RecordID.glGetNextRecordID(oClientInfo, "tdSalesContacts"));
                    sDataset = "INSERT INTO tdSalesContacts(ContactID," + sInsertFields + ") VALUES (" + sID + "," + sInsertValues + ")";

                    // On success the new ID is handed back through sNewRecordID; an insert that
                    // does not report exactly one row returns false.
                    if (DataMethods2.glDBExecute(oClientInfo, sDataset) == 1)
                        oUpdate.sNewRecordID = sID;
                    else
                        return false;

                    // update contact date
                    System.DateTime tXmlOrgDate = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sXmlNew, "txtContactDate", ""));
                    System.DateTime tXmlOrgTime = DataTypeFunctions.gdtTime(XmlFunctions.gsGetXMLText(sXmlNew, "txtContactDateTime", ""));
                    System.DateTime tContactDate = DataTypeFunctions.gdtCDate(
                        tXmlOrgDate.ToShortDateString() + " " + tXmlOrgTime.ToShortTimeString());
                    if (DataTypeFunctions.gbDate(tContactDate))
                        DataMethods2.glDBUpdate(oClientInfo, "tdSalesContacts", 
                                "ContactDate=" + tContactDate.gs2Sql(true),
                                "ContactID=" + DataTypeFunctions.glCInt(sID));
                }
            }

            // This is also reached when neither an update nor an insert produced any fields, in
            // which case nothing was written.
            return true;
        }

        #endregion
    }
}
