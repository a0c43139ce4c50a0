/*
 * Moves a mail folder to a new owner when the cboOwner value changes on save. gbUpdateOwner writes
 * the new owner to tdMailFolders and removes the folder's entry from the old owner's
 * tdMailFolderTrees. When the folder sits below a tree path, it also removes every node under that
 * path and marks those folders with RemoveManuell=-1. gbBaseUpdate passes on gbUpdateOwner's
 * result and reports its error text to the client.
 */
using dorrador.BusinessTasks.Base.General;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using Extensions = dorrador.Sys.Data.Extensions;

namespace dorrador.BusinessTasks.Base.Updates.BaseData
{
    public class MailFolder : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        #region Public Methods

        public bool gbBaseUpdate(ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            string sRecordID, sXmlOrig, sXmlNew, sOwnerNew, sOwnerOld;
            string sErrMsg = "";

            sRecordID = oUpdate.sRecordID;
            // An empty record ID or "0" means a new folder, so the new record ID is used.
            if (Extensions.bIsNullOrEmpty(sRecordID) || sRecordID == "0") sRecordID = oUpdate.sNewRecordID;
            sXmlOrig = oUpdate.sXmlOrigValues;
            sXmlNew = oUpdate.sXmlNewValues;
            // Both owners default to "*" when the node is missing from the XML.
            sOwnerNew = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboOwner", "*");
            sOwnerOld = XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "cboOwner", "*");

            // A failed owner update makes the save fail.
            if (!gbUpdateOwner(oClientInfo, DataTypeFunctions.glCInt(sRecordID), sOwnerNew, sOwnerOld, ref sErrMsg))
            {
                oClientInfo.oErrors.bAdd(sErrMsg);
                return false;
            }

            // No reload is requested after the owner update.
            oUpdate.bReload = false;

            return true;
        }

        /// <summary>
        /// Returns true as well when the owner is unchanged. Any exception stops the work and
        /// returns false with a translated message that names the old owner. sErrMsg may also be
        /// set by the gbDeleteGroupTree calls.
        /// </summary>
        public static bool gbUpdateOwner(dorrador.Sys.Data.ClientInfo oClientInfo, int lFolderID, string sOwnerNew, string sOwnerOld, ref string sErrMsg)
        {
            string sFolderTree;

            try
            {
                // Eigentümer leer:
                if (Extensions.bIsNullOrEmpty(sOwnerNew)) sOwnerNew = "*";

                // Besitzer geändert:
                if (sOwnerNew != sOwnerOld)
                {
                    DataMethods2.glDBUpdate(oClientInfo, "tdMailFolders", "Owner=" + DataTools.gsStr2Sql(sOwnerNew), "MailFolderID=" + lFolderID.ToString());

                    // The old owner's FolderTree path for this folder is read before its tree
                    // entry is deleted just below, because the subtree removal needs it.
                    sFolderTree = DataMethods.gsGetDBValue(oClientInfo, "FolderTree", "tdMailFolderTrees", "Owner=" + DataTools.gsStr2Sql(sOwnerOld) + " AND MailFolderID = " + lFolderID.ToString());
                    // MailFolderTree des alten Besitzers löschen
                    dorrador.BusinessTasks.Base.General.GroupTreesT.gbDeleteGroupTree(oClientInfo, "MailFolderTrees", DataTypeFunctions.gsCStr(lFolderID), ref sErrMsg, "Owner=" + DataTools.gsStr2Sql(sOwnerOld));
                    // After each group-tree removal, the old owner's rows left with a null
                    // FolderTree are deleted.
                    DataMethods2.glDBDelete(oClientInfo, "tdMailFolderTrees", "Owner=" + DataTools.gsStr2Sql(sOwnerOld) + " AND FolderTree is null");

                    // Wenn nicht root,
                    if (Extensions.bIsNotNullOrEmpty(sFolderTree))
                    {
                        // alle Knoten unterhalb löschen, und RemoveManuell Flag setzen
                        Recordset oRS = DataMethods.grsGetDBRecordset(oClientInfo, "MailFolderID", "tdMailFolderTrees", "FolderTree like " + DataTools.gsStr2Sql(sFolderTree + "%") + " and Owner=" + DataTools.gsStr2Sql(sOwnerOld), "", "FolderTree desc");
                        // The LIKE prefix selects every old-owner row whose path starts with this
                        // folder's path. The descending order puts longer paths with the same
                        // prefix first, so deeper nodes are handled before their parents.
                        while (!oRS.EOF)
                        {
                            GroupTreesT.gbDeleteGroupTree(oClientInfo, "MailFolderTrees", oRS["MailFolderID"].sValue, ref sErrMsg, "Owner=" + DataTools.gsStr2Sql(sOwnerOld));
                            DataMethods2.glDBDelete(oClientInfo, "tdMailFolderTrees", "Owner=" + DataTools.gsStr2Sql(sOwnerOld) + " AND FolderTree is null");
                            // Each removed folder is flagged RemoveManuell=-1 in tdMailFolders.
                            DataMethods2.glDBUpdate(oClientInfo, "tdMailFolders", "RemoveManuell=-1", "MailFolderID=" + DataTypeFunctions.glCInt(oRS["MailFolderID"].sValue).ToString());

                            oRS.MoveNext();
                        }
                    }
                }

                return true;
            }
            catch (System.Exception)
            {
                sErrMsg = Dictionary.gsTranslate(oClientInfo, "Fehler bei Aktualisierung des Postfachs: Eigentümer=" + sOwnerOld);
                return false;
            }
        }

        #endregion Public Methods
    }
}
