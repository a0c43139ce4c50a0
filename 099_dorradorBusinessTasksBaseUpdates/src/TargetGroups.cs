/*
 * Creates or updates a row in tdMarketingTargetGroups, with columns mapped by the
 * TableTargetGroups.xml table definition. Only the txtXmlMasterPage1/DlgParams subtree of the
 * original and new values is passed on, and an empty DlgParams element stands in when that subtree
 * is absent. An existing TargetGroupID gets an update expression plus ChangeDate/ChangeUser. A new
 * record gets creation stamps and an ID from RecordID, which is returned through sNewRecordID.
 */
using System;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Base.Updates.Marketing
{
    public class TargetGroups : IBaseUpdate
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

            if (oX.documentElement == null)
            {
                oClientInfo.LogSysEvent("Attributes: error parsing Org-Values 1: " + oXOrg.parseError.reason);
                return false;
            }

            // Using an empty DlgParams element when the node is missing means the builders get a
            // document with no fields instead of nothing.
            XmlNode oParams = oX.documentElement.selectSingleNode("txtXmlMasterPage1/DlgParams");
            string sNewParams;
            if (oParams == null)
                sNewParams = "<DlgParams></DlgParams>";
            else
                sNewParams = oParams.xml;

            // Only the new document's root is checked for null above; the original document's root
            // is used here directly.
            XmlNode oParamsOrg = oXOrg.documentElement.selectSingleNode("txtXmlMasterPage1/DlgParams");
            string sOrgParams;
            if (oParamsOrg == null)
                sOrgParams = "<DlgParams></DlgParams>";
            else
                sOrgParams = oParamsOrg.xml;


            
            if (oUpdate.sRecordID.bIsNotNullOrEmpty())
            {
                // Only the DlgParams subtrees are compared, not the whole value documents.
                if (!TableDefFunctions.gbBuildUpdateExpression(oClientInfo, sOrgParams, sNewParams,
                    oUpdate.sAppPath + "\\ie50\\CRM\\Marketing\\Targets\\TableTargetGroups.xml", ref sUpdateExpression, ref sErrorCode))
                {
                    // Unlike SalesContacts, the error code is added as it is, without a message
                    // lookup or translation.
                    oClientInfo.oErrors.bAdd(0, sErrorCode);
                    return false;
                }

                // ChangeDate, ChangeUser and bReload are touched only when some field produced an
                // update term.
                if (sUpdateExpression.bIsNotNullOrEmpty())
                {
                    sUpdateExpression = sUpdateExpression + ", ChangeDate=" + DataTools.gsDateTime2Sql(System.DateTime.Now);
                    sUpdateExpression = sUpdateExpression + ", ChangeUser=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
                    oUpdate.bReload = true;
                }
                if (sUpdateExpression.bIsNotNullOrEmpty())
                {
                    // Exactly one affected row is required; otherwise the method fails.
                    if (DataMethods2.glDBUpdate(oClientInfo, "tdMarketingTargetGroups", sUpdateExpression, "TargetGroupID=" + DataTypeFunctions.glCInt(oUpdate.sRecordID)) != 1)
                        return false;
                }
            }
            else
            {
                // create
                if (!TableDefFunctions.gbBuildInsertExpression(oClientInfo, sNewParams, oUpdate.sAppPath + "\\ie50\\CRM\\Marketing\\Targets\\TableTargetGroups.xml",
                    ref sInsertFields, ref sInsertValues, ref sErrorCode))
                {
                    oClientInfo.oErrors.bAdd(0, sErrorCode);
                    return false;
                }

                if (sInsertFields.bIsNotNullOrEmpty())
                {
                    // CreationDate is appended with the server time only when the table definition
                    // did not already supply it.
                    if (StringFunctions.InStr(1, sInsertFields, "CreationDate", true) == 0)
                    {
                        // add server date 
                        sInsertFields = sInsertFields + ",CreationDate";
                        sInsertValues = sInsertValues + "," +
                                        DataTools.gsDateTime2Sql(System.DateTime.Now);
                    }
                    // CreationUser is appended with the current user only when the table
                    // definition did not already supply it.
                    if (StringFunctions.InStr(1, sInsertFields, "CreationUser", true) == 0)
                    {
                        sInsertFields = sInsertFields + ",CreationUser";
                        sInsertValues = sInsertValues + "," + 
                            DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
                    }
                    oUpdate.bReload = true;
                }

                if (sInsertFields.bIsNotNullOrEmpty())
                {
                    // The primary key is always allocated here and placed first in the column
                    // list.
                    string sID = DataTypeFunctions.gsCStr(RecordID.glGetNextRecordID(oClientInfo, "tdMarketingTargetGroups"));
                    sDataset = "INSERT INTO tdMarketingTargetGroups(TargetGroupID," + sInsertFields + ") VALUES (" + sID + "," + sInsertValues + ")";

                    // Only a single-row insert publishes the new ID to the caller.
                    if (DataMethods2.glDBExecute(oClientInfo, sDataset) == 1)
                        oUpdate.sNewRecordID = sID;
                    else
                        return false;
                }
            }

            // True is also returned when nothing was written, for example when an insert yielded
            // no fields, and sNewRecordID then stays unset.
            return true;
        }

        #endregion
    }
}
