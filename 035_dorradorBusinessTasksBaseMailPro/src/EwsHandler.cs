/*
 * Keeps one Exchange Web Services session for a mailbox and mirrors it into the mail database.
 * gbLogin builds the ExchangeService from the main folder's properties, and the folder, mail and
 * send calls all go through that service, so login must come first; gbLogout drops it. Exchange
 * folders are tied to database folders by the EwsFolderId and RootFolderID folder properties, and
 * mails by tdMailInfos.MessageProviderID. lSelectFolder keeps the bound folder in moSelected,
 * which mbSyncFolderMails reads right after selecting. Folder lookups walk the tree below the
 * message root recursively with one FindFolders call per folder, and a mail is found by item id by
 * searching the folders one after another.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Base.MailProvider.Pop3;
using Microsoft.Exchange.WebServices.Data;
using EwsFolderId = Rebex.Net.EwsFolderId;
using EwsFolderInfo = Rebex.Net.EwsFolderInfo;
using MailMessage = Rebex.Mail.MailMessage;

namespace dorrador.BusinessTasks.Base.MailProvider.Ews
{
    /// <summary>
    /// One EWS session of an Exchange mailbox. The login data (Server = the EWS address, else
    /// autodiscover from EMail; User; the password) are the properties of the account's main folder
    /// (lEwsRootFolder); each database folder names its Exchange folder in EwsFolderId, and a stored
    /// mail keeps its Exchange item id in tdMailInfos.MessageProviderID.
    /// </summary>
    public class EwsHandler
    {
        /// <summary>
        /// Client context passed to every database, dictionary and error-log call.
        /// </summary>
        private readonly ClientInfo moClientInfo;
        /// <summary>
        /// Null until gbLogin succeeds; a failed login or gbLogout sets it back to null.
        /// </summary>
        private ExchangeService moService;
        /// <summary>
        /// Id of the folder last opened by lSelectFolder; mbSyncFolderMails lists its items.
        /// </summary>
        private FolderId moSelected;

        public EwsHandler(ClientInfo oClientInfo)
        {
            moClientInfo = oClientInfo;
        }

        /// <summary>The main folder (mfEWS) of the mailbox logged in to.</summary>
        public int lEwsRootFolder { get; private set; }

        /// <summary>
        /// Logs in with the main folder's account. As POP3's PopClient.gbLogin: a success clears the
        /// folder's error log and FailureCount; a failure goes into the client's errors, the event
        /// log (with LogInfo) and the folder's error log, and counts in FailureCount (the timer's back-off).
        /// </summary>
        public bool gbLogin(DynamicObject oFolder)
        {
            int lFolderID = oFolder.get_lProp("FolderID", 0);
            // The passed folder may be any folder of the account; its main folder is resolved
            // here, and the login data come from that folder's properties.
            lEwsRootFolder = EwsDBFunctions.glGetMainFolder(moClientInfo, lFolderID);
            DynamicObject oMain = EwsDBFunctions.goLoadFolderProperties(moClientInfo, lEwsRootFolder);
            try
            {
                moService = new ExchangeService(ExchangeVersion.Exchange2013);
                // The password is looked up by the main folder id, not by the passed folder.
                moService.Credentials = new NetworkCredential(oMain.get_sProp("User", ""), PasswordHandler.gsGetDecryptedPasswordEncryptTable(moClientInfo, lEwsRootFolder, true));
                if (oMain.get_sProp("Server", "") != "") moService.Url = new Uri(oMain.get_sProp("Server", ""));
                else moService.AutodiscoverUrl(oMain.get_sProp("EMail", ""), s => s.StartsWith("https://"));
                // Setting Url alone doesn't contact the server, so this one-folder search checks
                // the URL and credentials; any failure goes to the catch.
                moService.FindFolders(WellKnownFolderName.MsgFolderRoot, new FolderView(1));
                // The reset applies to the passed folder, whose error log and FailureCount the
                // failure branch also writes.
                FolderFunctions.gbUpdateMailFolderProperties(moClientInfo, lFolderID, "FailureCount", "0");
                MailTools.MailTools.gbClearMailErrorLog(moClientInfo, lFolderID);
                return true;
            }
            catch (Exception ex)
            {
                // Dropping the service keeps a half-built session from being used after a failed
                // login.
                moService = null;
                string sError = dorrador.Sys.Main.Dictionary.gsTranslate(moClientInfo, "Anmeldung am Mailserver fehlgeschlagen.") + "\r\nUser:\t" + oMain.get_sProp("User", "") +
                    "\r\nServer:  " + oMain.get_sProp("Server", "") + "\r\nError:   " + ex.Message;
                moClientInfo.oErrors.bAdd(sError);
                // The event log only gets the message when the main folder has LogInfo set; the
                // client's error list gets it in every case.
                if (oMain.get_bProp("LogInfo", false)) moClientInfo.LogSysEvent(sError, wfEnumEventLogEntryTypes.wfError);
                MailTools.MailTools.gbAddMailErrorLog(moClientInfo, lFolderID, dorrador.Sys.Main.Dictionary.gsTranslate(moClientInfo,
                    "gbLogin: Die Verbindung zum Mailserver konnte nicht hergestellt werden (FolderID:$1$).").Replace("$1$", lFolderID.ToString()));
                // Raises the folder's FailureCount, which the success branch resets to 0.
                FolderFunctions.glUpdateLoginErrorCount(moClientInfo, lFolderID);
                return false;
            }
        }

        /// <summary>
        /// Repeats the full login up to lTries times with no delay; zero or negative tries return
        /// false without trying.
        /// </summary>
        public bool bTryLogin(DynamicObject oFolder, int lTries)
        {
            for (int i = 0; i < lTries; i++)
                if (gbLogin(oFolder)) return true;
            return false;
        }

        /// <summary>
        /// The folder is only opened after a login succeeds, and any item count other than -1
        /// counts as success, so an empty folder (count 0) still gives true.
        /// </summary>
        public bool bTryLoginSelectFolder(DynamicObject oFolder, int lTries) =>
            bTryLogin(oFolder, lTries) && lSelectFolder((EwsFolderId)oFolder.get_sProp(Models.EWSProperties.EwsFolderId.ToString(), "")) != -1;

        /// <summary>Opens the Exchange folder; its item count, -1 when it can't be opened.</summary>
        public long lSelectFolder(EwsFolderId oFolderId)
        {
            try
            {
                // Binding reads the folder from the server; a bad id or a server error is added to
                // the client's errors and gives -1, leaving moSelected at the previously selected
                // folder.
                Folder o = Folder.Bind(moService, new FolderId(oFolderId.Id));
                moSelected = o.Id;
                return o.TotalCount;
            }
            catch (Exception ex)
            {
                moClientInfo.oErrors.bAdd(ex.Message);
                return -1;
            }
        }

        /// <summary>
        /// Only forgets the service and the selection; no server call is made and bForce is not
        /// read.
        /// </summary>
        public bool gbLogout(bool bForce)
        {
            moService = null;
            moSelected = null;
            return true;
        }

        /// <summary>
        /// A null or empty id stands for the mailbox's message root, the top of the folder tree.
        /// </summary>
        private FolderId moFolderId(string sEwsFolderId) => string.IsNullOrEmpty(sEwsFolderId) ? new FolderId(WellKnownFolderName.MsgFolderRoot) : new FolderId(sEwsFolderId);

        /// <summary>
        /// Lists only the direct children of the folder, in a single view of up to int.MaxValue
        /// folders.
        /// </summary>
        private List<Folder> moSubFolders(string sEwsFolderId) => moService.FindFolders(moFolderId(sEwsFolderId), new FolderView(int.MaxValue)).Folders.ToList();

        /// <summary>Whether a folder of that name is in the mailbox (below the parent folder when one is given).</summary>
        public bool bFolderExists(string sFolderName) => mbFindFolder(null, sFolderName) != null;

        /// <summary>
        /// Compares DisplayName exactly and only among the direct children of the parent; the
        /// one-argument overload searches the whole tree.
        /// </summary>
        public bool bFolderExists(string sParentEwsFolderId, string sFolderName) => moSubFolders(sParentEwsFolderId).Any(o => o.DisplayName == sFolderName);

        /// <summary>
        /// Depth-first search: a child is compared before its subtree is searched, so with
        /// duplicate names the first match in that order is returned; null when none matches.
        /// </summary>
        private Folder mbFindFolder(string sParentEwsFolderId, string sFolderName)
        {
            foreach (Folder o in moSubFolders(sParentEwsFolderId))
            {
                if (o.DisplayName == sFolderName) return o;
                Folder oSub = mbFindFolder(o.Id.UniqueId, sFolderName);
                if (oSub != null) return oSub;
            }
            return null;
        }

        /// <summary>
        /// Unlike lSelectFolder, nothing is caught here, so a bad id throws to the caller.
        /// </summary>
        public EwsFolderInfo GetFolderInfo(string sEwsFolderId)
        {
            Folder o = Folder.Bind(moService, new FolderId(sEwsFolderId));
            return new EwsFolderInfo(new EwsFolderId(o.Id.UniqueId), o.DisplayName, o.TotalCount);
        }

        /// <summary>
        /// HardDelete removes the folder for good instead of moving it to Deleted Items.
        /// </summary>
        public void DeleteFolder(string sEwsFolderId) => Folder.Bind(moService, new FolderId(sEwsFolderId)).Delete(DeleteMode.HardDelete);

        public void RenameFolder(string sEwsFolderId, string sNewName)
        {
            Folder o = Folder.Bind(moService, new FolderId(sEwsFolderId));
            o.DisplayName = sNewName;
            o.Update();
        }

        /// <summary>Exchange folders are not subscribed to: every folder of the mailbox is there.</summary>
        public void Subscribe(string sFolderName) { }

        public void Unsubscribe(string sFolderName) { }

        /// <summary>The names of the folders below the named folder (the mailbox's top folders for "").</summary>
        public List<string> GetEwsSubFolders(string sFolderName)
        {
            // An empty name lists the root's children; a name that isn't found also yields null
            // and so lists the root's children too.
            Folder o = string.IsNullOrEmpty(sFolderName) ? null : mbFindFolder(null, sFolderName);
            return moSubFolders(o?.Id.UniqueId).Select(x => x.DisplayName).ToList();
        }

        /// <summary>
        /// Fetches the direct subfolders only to count them.
        /// </summary>
        public bool gbHasSubFolders(string sEwsFolderId) => moSubFolders(sEwsFolderId).Count > 0;

        /// <summary>
        /// Keys are display names, so when two folders share a name the one reached later in the
        /// walk replaces the earlier entry; Subscribed is set to true because Exchange has no
        /// subscriptions.
        /// </summary>
        public Dictionary<string, EwsFolderInfoProperties> GetFolderPropertiesList()
        {
            Dictionary<string, EwsFolderInfoProperties> colFolders = new Dictionary<string, EwsFolderInfoProperties>();
            foreach (Folder o in mbAllFolders(null))
                colFolders[o.DisplayName] = new EwsFolderInfoProperties(new EwsFolderInfo(new EwsFolderId(o.Id.UniqueId), o.DisplayName, o.TotalCount)) { Subscribed = true };
            return colFolders;
        }

        /// <summary>
        /// Lazy pre-order walk: each folder is yielded before its descendants, and the FindFolders
        /// calls only run as the caller enumerates.
        /// </summary>
        private IEnumerable<Folder> mbAllFolders(string sEwsFolderId)
        {
            foreach (Folder o in moSubFolders(sEwsFolderId))
            {
                yield return o;
                foreach (Folder oSub in mbAllFolders(o.Id.UniqueId)) yield return oSub;
            }
        }

        /// <summary>Creates the Exchange folder for the database folder lInsertFolderID below the parent's Exchange folder.</summary>
        public bool gbCreateFolder(int lParentFolderID, int lInsertFolderID, string sInsertFolderName)
        {
            // Save sends the create request; the new folder's Exchange id exists only after it.
            Folder o = new Folder(moService) { DisplayName = sInsertFolderName };
            // When the parent is the main folder itself, the new folder goes directly below the
            // message root; otherwise below the parent's stored EwsFolderId.
            o.Save(moFolderId(lParentFolderID == lEwsRootFolder ? "" : EwsDBFunctions.msGetEwsFolderId(moClientInfo, lParentFolderID)));
            // Both properties are needed for mlGetDBFolder to find this folder again within this
            // account; the second write only runs if the first succeeds.
            return FolderFunctions.gbUpdateMailFolderProperties(moClientInfo, lInsertFolderID, Models.EWSProperties.EwsFolderId.ToString(), o.Id.UniqueId)
                && FolderFunctions.gbUpdateMailFolderProperties(moClientInfo, lInsertFolderID, Models.EWSProperties.RootFolderID.ToString(), lEwsRootFolder.ToString());
        }

        /// <summary>Makes a database folder below the main folder for every mail folder of the mailbox that has none.</summary>
        public bool mbRefreshFolderStructure(DynamicObject oFolder)
        {
            // Starts at the message root with the main folder as database parent; new folders get
            // the main folder's owner. The result is true whatever was created.
            mRefreshFolders("", lEwsRootFolder, FolderFunctions.gsGetFolderOwner(moClientInfo, lEwsRootFolder));
            return true;
        }

        private void mRefreshFolders(string sEwsParentId, int lParentID, string sOwner)
        {
            // Only mail folders are mirrored (FolderClass null or IPF.Note); folders of other
            // classes are skipped together with their subtrees.
            foreach (Folder o in moSubFolders(sEwsParentId).Where(x => x.FolderClass == null || x.FolderClass == "IPF.Note"))
            {
                // Matching is by Exchange id within this account, so a folder renamed in Exchange
                // is found again rather than created twice; its database name is not changed.
                int lFolderID = mlGetDBFolder(o.Id.UniqueId);
                if (lFolderID == 0)
                {
                    lFolderID = EwsDBFunctions.glCreateFolder(moClientInfo, sOwner, lParentID, o.DisplayName, o.DisplayName, o.Id.UniqueId);
                    FolderFunctions.gbUpdateMailFolderProperties(moClientInfo, lFolderID, Models.EWSProperties.EwsFolderId.ToString(), o.Id.UniqueId);
                    FolderFunctions.gbUpdateMailFolderProperties(moClientInfo, lFolderID, Models.EWSProperties.RootFolderID.ToString(), lEwsRootFolder.ToString());
                    if (o.Id.UniqueId == WellKnownFolderName.Inbox.ToString())
                        FolderFunctions.gbUpdateMailFolderProperties(moClientInfo, lFolderID, Models.EWSProperties.EwsInboxFolder.ToString(), "-1");
                    if (o.Id.UniqueId == WellKnownFolderName.DeletedItems.ToString())
                        FolderFunctions.gbUpdateMailFolderProperties(moClientInfo, lFolderID, Models.EWSProperties.EwsDeletedFolder.ToString(), "-1");
                }
                // Recursion runs below both existing and new folders, so new subfolders of an
                // already mapped folder are picked up.
                mRefreshFolders(o.Id.UniqueId, lFolderID, sOwner);
            }
        }

        /// <summary>
        /// The subquery limits the match to folders whose RootFolderID is the current main folder,
        /// so two accounts may hold the same Exchange id; 0 means no folder matched.
        /// </summary>
        private int mlGetDBFolder(string sEwsFolderId)
        {
            QueryParams p = new QueryParams("ID", sEwsFolderId);
            p.AddParamString("Root", lEwsRootFolder.ToString());
            return DataMethods.glGetDBValuePQ(moClientInfo, "MailFolderID", "tdMailFolderProperties",
                "PropertyName='EwsFolderId' AND PropertyValue=@ID AND MailFolderID IN (SELECT MailFolderID FROM tdMailFolderProperties WHERE PropertyName='RootFolderID' AND PropertyValue=@Root)", p, 0);
        }

        /// <summary>
        /// Brings each folder in step with its Exchange folder: mails not stored yet are fetched
        /// into the folder; stored mails whose item the folder no longer has are removed.
        /// </summary>
        public bool mbSyncFolderMails(ArrayList oFolders, DynamicObject oParams)
        {
            foreach (DynamicObject oFolder in oFolders)
            {
                int lFolderID = oFolder.get_lProp("FolderID", 0);
                string sEwsFolderId = oFolder.get_sProp(Models.EWSProperties.EwsFolderId.ToString(), "");
                // Folders without an Exchange id, or that can't be opened, are skipped;
                // lSelectFolder has already recorded the error.
                if (sEwsFolderId == "" || lSelectFolder(new EwsFolderId(sEwsFolderId)) == -1) continue;
                // All items are fetched in one view; items that aren't EmailMessage are dropped
                // here and so also count as absent in the removal pass below.
                List<EmailMessage> colMails = moService.FindItems(moSelected, null, new ItemView(int.MaxValue)).OfType<EmailMessage>().ToList();
                MessageMime oMime = new MessageMime();
                foreach (EmailMessage o in colMails)
                {
                    // A mail already stored with this item id in this folder is skipped, so
                    // repeated syncs don't add duplicates.
                    if (mlGetMailID(o.Id.UniqueId, lFolderID) != 0) continue;
                    int lMailID = 0;
                    // The item id becomes the mail's provider id, which later syncs, moves and
                    // moBindMail rely on; the returned MailID is not used.
                    oMime.gbSaveMail(moClientInfo, null, lFolderID, o.Id.UniqueId, ref lMailID, false, "", false, o.MimeContent.Content);
                }
                // Second pass: each stored mail of the folder whose provider id is not among the
                // listed items is deleted completely, so a mail removed or moved away in Exchange
                // leaves this folder too.
                Recordset rs = DataMethods.grsGetDBRecordsetPQ(moClientInfo, "MailID,MessageProviderID", "tdMailInfos", "FolderID=@Folder", new QueryParams("Folder", lFolderID), "", "");
                for (; !rs.EOF; rs.MoveNext())
                    if (!colMails.Any(o => o.Id.UniqueId == rs["MessageProviderID"].sValue))
                        new EMail { lMailID = rs["MailID"].lValue }.gbDeleteComplete(moClientInfo, true, "", false);
            }
            return true;
        }

        /// <summary>
        /// Returns 0 when the folder has no mail with that provider id.
        /// </summary>
        private int mlGetMailID(string sProviderID, int lFolderID)
        {
            QueryParams p = new QueryParams("ID", sProviderID);
            p.AddParamInt("Folder", lFolderID);
            return DataMethods.glGetDBValuePQ(moClientInfo, "MailID", "tdMailInfos", "MessageProviderID=@ID AND FolderID=@Folder", p, 0);
        }

        /// <summary>The mail of that item id, in whichever folder of the mailbox it is.</summary>
        private EmailMessage moBindMail(string sMessageProviderID) =>
            mbAllFolders(null).Select(f => moService.FindItems(f.Id, new SearchFilter.IsEqualTo(ItemSchema.Id, sMessageProviderID), new ItemView(1)).Items.FirstOrDefault())
                .FirstOrDefault(o => o != null) as EmailMessage;

        /// <summary>Deletes the mail in Exchange: for good, or into the deleted items.</summary>
        public bool bDeleteMessage(string sMessageProviderID, bool bDeletePermanently)
        {
            // Searches folder by folder; false when no folder has that item.
            EmailMessage o = moBindMail(sMessageProviderID);
            if (o == null) return false;
            o.Delete(bDeletePermanently ? DeleteMode.HardDelete : DeleteMode.MoveToDeletedItems);
            return true;
        }

        /// <summary>Moves the mails in Exchange and the database to the target folder.</summary>
        public bool bMoveMessages(DynamicObject oSource, DynamicObject oTarget, string[] asMailIDs, DynamicObject oParams) =>
            mbTransferMessages(oTarget, asMailIDs, true);

        public bool bCopyMessages(DynamicObject oSource, DynamicObject oTarget, string[] asMailIDs, DynamicObject oParams) =>
            mbTransferMessages(oTarget, asMailIDs, false);

        /// <summary>
        /// Returns false if any mail couldn't be found in Exchange; the other mails are still
        /// transferred.
        /// </summary>
        private bool mbTransferMessages(DynamicObject oTarget, string[] asMailIDs, bool bMove)
        {
            bool bAll = true;
            FolderId oTargetID = new FolderId(oTarget.get_sProp(Models.EWSProperties.EwsFolderId.ToString(), ""));
            // Ids that convert to 0 are dropped and duplicates removed; for "5","0","5" only mail
            // 5 is transferred, once.
            foreach (int lMailID in asMailIDs.Select(s => DataTypeFunctions.glCInt(s)).Where(l => l != 0).Distinct())
            {
                EmailMessage o = moBindMail(DBFunctions.gsGetMailMessageProviderID(moClientInfo, lMailID));
                if (o == null) { bAll = false; continue; }
                Item oNew = bMove ? o.Move(oTargetID) : o.Copy(oTargetID);
                // A copy leaves the database rows untouched; only a move rewrites them.
                if (!bMove) continue;
                QueryParams p = new QueryParams("Folder", oTarget.get_lProp("FolderID", 0));
                p.AddParamString("Uid", oNew.Id.UniqueId);
                p.AddParamInt("MailID", lMailID);
                // The moved item gets a new id from Exchange, so folder, original folder and
                // provider id are all switched to the target.
                DataMethods2.glDBUpdatePQ(moClientInfo, "tdMailInfos", "FolderID=@Folder, OrigFolderID=@Folder, MessageProviderID=@Uid", "MailID=@MailID", p);
            }
            return bAll;
        }

        public bool bTryUploadMessage(DynamicObject oFolder, int lMailID, DynamicObject oParams, int lTries)
        {
            // Repeats the whole store, including the disk round trip, up to lTries times; zero or
            // negative tries return false.
            for (int i = 0; i < lTries; i++)
                if (mbStoreMessage(oFolder, lMailID, oParams)) return true;
            return false;
        }

        /// <summary>Stores a mail of the database in the folder's Exchange folder and remembers its item id.</summary>
        public bool mbStoreMessage(DynamicObject oFolder, int lMailID, DynamicObject oParams)
        {
            EMail oMail = new EMail();
            if (!oMail.gbLoadInfo(moClientInfo, lMailID)) return false;
            // The mail is written to a file and read back as bytes for the MIME content; the file
            // is deleted before the save to Exchange.
            string sFile = oMail.gsSaveMailToDisk(moClientInfo, true);
            // The stored copy is marked read.
            EmailMessage o = new EmailMessage(moService) { MimeContent = new MimeContent("UTF-8", System.IO.File.ReadAllBytes(sFile)), IsRead = true };
            System.IO.File.Delete(sFile);
            o.Save(new FolderId(oFolder.get_sProp(Models.EWSProperties.EwsFolderId.ToString(), "")));
            QueryParams p = new QueryParams("Folder", oFolder.get_lProp("FolderID", 0));
            p.AddParamString("Uid", o.Id.UniqueId);
            p.AddParamInt("MailID", lMailID);
            // Success means exactly one tdMailInfos row was updated with the new item id.
            return DataMethods2.glDBUpdatePQ(moClientInfo, "tdMailInfos", "FolderID=@Folder, OrigFolderID=@Folder, MessageProviderID=@Uid", "MailID=@MailID", p) == 1;
        }

        /// <summary>Sets the mail's read flag (tdMailReads) in Exchange.</summary>
        public bool mbUploadMessageFlags(DynamicObject oFolder, int lMailID, string sMessageProviderID)
        {
            // An empty provider id or an item found in no folder gives false without any update.
            EmailMessage o = string.IsNullOrEmpty(sMessageProviderID) ? null : moBindMail(sMessageProviderID);
            if (o == null) return false;
            // The mail counts as read exactly when a tdMailReads row exists; AlwaysOverwrite
            // replaces the server's value even if it changed in the meantime.
            o.IsRead = DataMethods.gbDBExistsPQ(moClientInfo, "1", "tdMailReads", "MailID=@ID", new QueryParams("ID", lMailID));
            o.Update(ConflictResolutionMode.AlwaysOverwrite);
            return true;
        }

        /// <summary>Reads the mail again from Exchange into the store (same MailID).</summary>
        public bool gbReloadMail(EMail oMail, KeyValuePair<int, string> oCertificate)
        {
            EmailMessage o = moBindMail(DBFunctions.gsGetMailMessageProviderID(moClientInfo, oMail.lMailID));
            if (o == null) return false;
            // The current MIME is parsed into a new mail for the same folder.
            EMail oNew = new MessageMime().goParseMail(moClientInfo, o.MimeContent.Content, oMail.lFolderID, false);
            // Keeping MailID and owner makes the save overwrite the stored mail instead of adding
            // one.
            oNew.lMailID = oMail.lMailID;
            oNew.sOwner = oMail.sOwner;
            return oNew.gbSaveInfo(moClientInfo, oMail.sOwner);
        }

        /// <summary>Sends the message; the copy is kept in Sent Items, or in the given folder.</summary>
        public void mSendMessage(MailMessage oMailMessage) => mSendMessage(oMailMessage, null);

        public void mSendMessage(MailMessage oMailMessage, EwsFolderId oSavedCopyFolder)
        {
            EmailMessage o = new EmailMessage(moService) { Subject = oMailMessage.Subject };
            // Without a folder, the sent copy is saved in Sent Items.
            o.SendAndSaveCopy(oSavedCopyFolder == null ? new FolderId(WellKnownFolderName.SentItems) : new FolderId(oSavedCopyFolder.Id));
        }

        /// <summary>
        /// Sends a plain-text message to one recipient; the copy goes to Sent Items.
        /// </summary>
        public void mSendMessage(string sFrom, string sTo, string sSubject, string sBody)
        {
            EmailMessage o = new EmailMessage(moService) { From = new EmailAddress(sFrom), Subject = sSubject, Body = new MessageBody(BodyType.Text, sBody) };
            o.ToRecipients.Add(new EmailAddress(sTo));
            o.SendAndSaveCopy();
        }
    }
}
