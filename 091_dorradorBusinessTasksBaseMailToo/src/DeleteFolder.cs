/*
 * Handles the deletion of an incoming-mail folder whose ID arrives as the text in sParams. Both
 * handlers react only to the EntityDelete publisher with the IncomeFolders event. OnInfo builds
 * the confirmation question for that delete, noting any remaining mails and subfolders and what
 * happens to server copies. OnBefore removes the folder's mails, then walks its direct subfolders,
 * removing their mails and calling itself for each to reach deeper levels. OnAfter does nothing.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Email;
using dorrador.Sys.FileObjects;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Base.MailTools
{
    public class DeleteFolder : ISysEvents
    {
        #region ISysEvents Members

        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bError, ref string sMsg)
        {
        }

        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bCancel, ref string sMsg)
        {
            if (sPublisher == "EntityDelete" && sEventName == "IncomeFolders")
            {
                int lFolderID = DataTypeFunctions.glCInt(sParams);

                // first delete all mails within the folder
                Recordset rsSearch = DataMethods.grsGetDBRecordset(oClientInfo, "MailID", "tdMailInfos", "FolderID=" + lFolderID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                while (!rsSearch.EOF)
                {
                    int lMailID = rsSearch[0].lValue;
                    // Rows with a MailID of zero or less are skipped. gbDeleteInfo runs only when
                    // gbLoadInfo reports that the mail was loaded into the new object.
                    if (lMailID > 0)
                    {
                        var oEmail = new EMail();
                        if (oEmail.gbLoadInfo(oClientInfo, lMailID))
                            oEmail.gbDeleteInfo(oClientInfo, true, true, oClientInfo.oClientProperties.sCurrentUser, false);
                    }

                    rsSearch.MoveNext();
                }

                // then delete all mails within the subfolders

                rsSearch = FolderFunctions.grsGetSubFolders(oClientInfo, lFolderID);
                // Only direct subfolders are listed here; deeper levels are reached by handling the
                // same event again for each subfolder.
                while (!rsSearch.EOF)
                {
                    int lMailFolderID = rsSearch[0].lValue;
                    // Each subfolder's mails are removed before the event is handled for that
                    // subfolder.
                    Recordset rsSearch2 = DataMethods.grsGetDBRecordset(oClientInfo, "MailID", "tdMailInfos", $"FolderID={lMailFolderID}", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    while (!rsSearch2.EOF)
                    {
                        int lMailID = rsSearch2[0].lValue;
                        if (lMailID > 0)
                        {
                            var oEmail = new EMail();
                            if (oEmail.gbLoadInfo(oClientInfo, lMailID))
                                oEmail.gbDeleteInfo(oClientInfo, true, true, oClientInfo.oClientProperties.sCurrentUser, false);
                        }

                        rsSearch2.MoveNext();
                    }

                    // may have their own subfolders, too => go recursive here
                    bool bSubCancel = false;
                    // A separate bSubCancel lets the nested call start uncancelled. sMsg is passed
                    // by reference, so any text the nested call adds ends up in the caller's
                    // message.
                    OnBefore(oClientInfo, "EntityDelete", "IncomeFolders", lMailFolderID.ToString(), ref bSubCancel, ref sMsg);
                    if (bSubCancel)
                    {
                        // If the nested handling cancels, the whole delete is cancelled and
                        // the remaining subfolders are left untouched; sMsg carries the reason.
                        bCancel = true;
                        return;
                    };

                    rsSearch.MoveNext();
                }
            }
        }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref string sMsg)
        {
            // Set by either check below, so the note about mail-server copies is added only for
            // folders that still hold mails or subfolders.
            bool bFolderNotEmpty = false;

            if (sPublisher == "EntityDelete" && sEventName == "IncomeFolders")
            {
                int lFolderID = DataTypeFunctions.glCInt(sParams);

                // Check whether folder is empty for different folder types
                string sFolderType = DataMethods.gsGetDBValue(oClientInfo, "MailFolderType", "tdMailFolders", "MailFolderID=" + lFolderID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                // Check whether folder contains mail files
                if (DataMethods.gbDBExists(oClientInfo, "1", "tdMailInfos", "FolderID=" + lFolderID.ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData))
                {
                    // Each fragment is appended with a trailing space, so text already in sMsg is
                    // kept and the pieces run on as one paragraph.
                    sMsg = sMsg + Dictionary.gsTranslate(oClientInfo, "Der Ordner enthält noch Nachrichten.") + " ";
                    bFolderNotEmpty = true;
                }

                // Check whether folder has subfolders
                Recordset rsSubfolders = FolderFunctionsImap.frsGetSubFolders(oClientInfo, lFolderID);
                if (!rsSubfolders.EOF)
                {
                    sMsg = sMsg + Dictionary.gsTranslate(oClientInfo, "Der Ordner enthält noch Unterordner.") + " ";
                    bFolderNotEmpty = true;
                }

                if (bFolderNotEmpty)
                {
                    // Folder types whose names begin with mfIMAP or mfEWS get the note that the
                    // server keeps its messages. Every other type gets the note that the
                    // information is lost unless the server holds a copy.
                    if ((sFolderType.StartsWith("mfIMAP")) || (sFolderType.StartsWith("mfEWS")))
                        sMsg = sMsg + Dictionary.gsTranslate(oClientInfo, "Die Nachrichten werden in der dorrador gelöscht, bleiben aber auf dem Mail-Server erhalten.") + " ";
                    else
                        sMsg = sMsg + Dictionary.gsTranslate(oClientInfo, "Die Nachrichten werden in der dorrador gelöscht, wenn keine Kopie auf dem Mail-Server existiert, sind die Information damit verloren.") + " ";

                }
                // The closing question is added whether or not the folder is empty. Example: an
                // mfIMAP folder with mails and no subfolders gets the mails fragment, then the
                // server note, then this question.
                sMsg = sMsg + Dictionary.gsTranslate(oClientInfo, "Möchten Sie diesen Ordner vollständig aus dem System löschen?");
            }
        }

        #endregion
    }
}
