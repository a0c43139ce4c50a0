/*
 * Connects the ERP mail-folder records in the database to an IMAP server. Each operation that
 * talks to the server loads a folder's properties, opens its own ImapHandler, logs in (and for
 * mail operations also selects the folder), does its work and logs out in a finally block, so no
 * connection outlives a call and the class keeps no fields. Longer work (folder sync, structure
 * refresh and the gbStart* mail operations) goes to the thread pool through private workers that
 * unpack a positional object array, usually together with a ClientInfo rebuilt by mGetClientInfo.
 * Sync and structure refresh share a lock that is stored as folder properties on the account's
 * main folder: the caller sets it before queuing, the worker clears it in finally, and a lock
 * older than the MailSynchronTime setting counts as stale. Most public methods catch exceptions,
 * log them through LogSysEvent, add them to oErrors and report failure as a bool.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Rebex.Net;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using OutSqlMethods = dorrador.Sys.Data.DataMethods;
using OutSqlMethods2 = dorrador.Sys.Data.DataMethods2;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using OutDict = dorrador.Sys.Main.Dictionary;
using OutEvents = dorrador.Sys.Main.SysEvents;
using OutSettings = dorrador.Sys.Main.Settings;

namespace dorrador.BusinessTasks.Base.MailProvider.Imap
{
    public class ImapClient : IMailFolderImap
    {
        /// <summary>
        /// Has an empty body. The class has no fields, so each call creates its own ImapHandler and
        /// no state carries over from one call to the next.
        /// </summary>
        public ImapClient()
        {
        }

        /// <summary>
        /// Synchronisiert einen IMAP-Mailordner auf dem Server mit dem Mailordner in der ERP-Datenbank.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lFolderID"></param>
        /// <param name="bDelete">Löscht Mails in der Datenbank, falls bei der Synchronisation Unstimmigkeiten zwischen Server und Datenbank auftreten.</param>
        /// <returns></returns>
        public bool gbSyncFolderMails(ClientInfo oClientInfo, int lFolderID, bool bDelete)
        {
            // Forwards with bDeleteExistingMails and bTimerService both set to false.
            return gbSyncFolderMails(oClientInfo, lFolderID, bDelete, false);
        }

        public bool gbSyncFolderMails(ClientInfo oClientInfo, int lFolderID, bool bDelete, bool bDeleteExistingMails)
        {
            // Forwards with bTimerService set to false, so the worker takes the interactive path,
            // which may widen the sync to the main folder.
            return gbSyncFolderMails(oClientInfo, lFolderID, bDelete, bDeleteExistingMails, false);
        }

        /// <summary>
        /// Builds a ClientInfo for background use by passing the caller's sClientID and sAppName to
        /// ClientLogin.goGetClientInfo, then copies the caller's application and document paths
        /// onto the result. Returns null when the caller's info is null or the lookup gives
        /// nothing. The gbStart* methods treat that null as the signal to skip queuing (sync and
        /// refresh) or to run the work synchronously on the caller's own ClientInfo.
        /// </summary>
        private ClientInfo mGetClientInfo(ClientInfo oClientInfo)
        {
            ClientInfo oClient = null;
            if(!oClientInfo.IsNull())
            {
                oClient = ClientLogin.goGetClientInfo(oClientInfo.sClientID, oClientInfo.sAppName);
                if(!oClient.IsNull())
                {
                    oClient.sAppPath = oClientInfo.sAppPath;
                    oClient.sDocPath = oClientInfo.sDocPath;
                }
            }

            return oClient;
        }

        /// <summary>
        /// Starts a background sync of a folder, or of its whole mailbox depending on folder
        /// settings, and returns at once. Returns true without doing anything when no background
        /// ClientInfo can be built, when the main folder is already locked, or when no main folder
        /// is found, so true does not mean a sync ran. Returns false only when setting the lock or
        /// queuing throws.
        /// </summary>
        public bool gbSyncFolderMails(ClientInfo oClientInfo, int lFolderID, bool bDelete, bool bDeleteExistingMails, bool bTimerService)
        {
            try
            {
                ClientInfo oClient = mGetClientInfo(oClientInfo);
                if(oClient.IsNull())
                    return true;

                // The AllowSystemUser marker is read from the caller's session cache and written
                // into the rebuilt client's cache, because the worker only ever sees oClient. Only
                // the exact string "-1" triggers the copy.
                if(oClientInfo.oSessionCache.gsGetValue("EMail", "LoadInfo", "AllowSystemUser", "") == "-1")
                    oClient.oSessionCache.gbSetValue("EMail", "LoadInfo", "AllowSystemUser", -1);

                int lMainFolderID = 0;
                // The lock is checked on the account's main folder, not on lFolderID, so syncs of
                // two different subfolders of one account still exclude each other. A stale lock
                // is cleared inside this call and reported as free.
                if(mbMainFolderIsLocked(oClientInfo, lFolderID, out lMainFolderID))
                    return true;

                // When no main folder id comes back (0), there is nothing to lock against, so the
                // sync is skipped.
                if(lMainFolderID == 0) return true;

                //'Ordner/Hauptordner des IMAP-Accounts wird gesperrt
                mLockFolder(oClientInfo, lMainFolderID);
                // The lock is set before the work item is queued, so a second call that arrives
                // before the worker starts already sees it. The worker's finally block releases
                // it. TimerService is the only value put into oParams here.
                DynamicObject oParams = new DynamicObject();
                oParams.set_Prop("TimerService", bTimerService);
                // Positional argument array: _SyncFolder reads index 0 as ClientInfo, 1 as the
                // folder id and 2 as the DynamicObject, so this order must match the worker.
                object[] args = { oClient, lFolderID, oParams };
                ThreadPool.QueueUserWorkItem(_SyncFolder, args);
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(ex.Message);
                // Releases the lock on failure. mUnlockMainFolder resolves the main folder again
                // from the same lFolderID that was used for locking.
                mUnlockMainFolder(oClientInfo, lFolderID);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Pool-thread worker. It decides which folders to sync, logs in once and passes the whole
        /// list together with the parameters to ImapHandler.gbSyncFolder. All errors are caught
        /// here, because nothing above the thread pool would see them.
        /// </summary>
        private void _SyncFolder(object args)
        {
            ImapHandler MailClient = null;
            ClientInfo oClientInfo = null;
            int lFolderID = 0;
            bool bTimerService = false;

            try
            {
                Array oParams = (Array)args;
                oClientInfo = (ClientInfo)oParams.GetValue(0);
                lFolderID = (int)oParams.GetValue(1);
                DynamicObject parameters = (DynamicObject)oParams.GetValue(2);

                DynamicObject oFolder = FolderFunctionsImap.goLoadFolderProperties(oClientInfo, lFolderID);
                bool bSynchronEntireMailbox = oFolder.get_bProp("SynchronEntireMailbox", false);
                // A null parameters object counts as an interactive (non-timer) call.
                bTimerService = !parameters.IsNull() && parameters.get_bProp("TimerService", false);

                // Only interactive calls escalate. When the requested subfolder has its own flag
                // off but its main folder has SynchronEntireMailbox set, the sync switches to the
                // main folder. From then on lFolderID, including the id unlocked in finally and
                // shown in error messages, refers to the main folder. Timer-service runs keep the
                // folder they were given.
                if(!bSynchronEntireMailbox && !bTimerService)
                {
                    int lmainFolderID = FolderFunctionsImap.glGetMainFolder(oClientInfo, lFolderID);
                    if(lmainFolderID != lFolderID)
                    {
                        bSynchronEntireMailbox = FolderFunctions.gbGetMailFolderProperty(oClientInfo, lmainFolderID, "SynchronEntireMailbox");
                        if(bSynchronEntireMailbox)
                        {
                            lFolderID = lmainFolderID;
                            oFolder = FolderFunctionsImap.goLoadFolderProperties(oClientInfo, lFolderID);
                        }
                    }
                }
                // Collects the DynamicObject property sets of all folders to sync, which are
                // handed over as one batch.
                ArrayList oFolders = new ArrayList();

                if(bSynchronEntireMailbox)
                {
                    // Interactive runs always include the root folder. A timer-service run
                    // includes it only when the root's Synchronize column in tdMailFolders is
                    // true, so a timer can sync checked subfolders while skipping an unchecked
                    // root.
                    if(!bTimerService || OutSqlMethods.gbGetDBValue(oClientInfo, "Synchronize", "tdMailFolders", "MailFolderID=" + lFolderID, false, PublicEnums.wfEnumDataSources.wfDataSourceData))
                        oFolders.Add(oFolder);
                    
                    // A null recordset leaves the list with at most the root folder.
                    Recordset rsSubFolder = FolderFunctionsImap.frsGetSubFolders(oClientInfo, lFolderID);

                    if(!rsSubFolder.IsNull())
                    {
                        while(!rsSubFolder.EOF)
                        {
                            // Only rows whose Synchronize value is exactly -1 are added. Example:
                            // rows (12, -1) and (13, 0) mean only folder 12's properties are
                            // loaded and added.
                            if(rsSubFolder["Synchronize"].lValue == -1)
                                oFolders.Add(FolderFunctionsImap.goLoadFolderProperties(oClientInfo, rsSubFolder.get_Fields("MailFolderID").lValue));

                            rsSubFolder.MoveNext();
                        }
                    }
                }
                else
                    oFolders.Add(oFolder);
                
                // An empty list skips the connection entirely. This happens in a timer run where
                // the root and every subfolder are unchecked.
                if(oFolders.Count > 0)
                {
                    MailClient = new ImapHandler(oClientInfo);
                    // Login uses oFolder, which is the root or the single requested folder, for
                    // the whole batch.
                    if(MailClient.gbLogin(oFolder))
                        MailClient.gbSyncFolder(oFolders, parameters);
                    else if(bTimerService)
                    {
                        // For timer-service runs, a failed login is signalled through the session
                        // cache entry TimerService/CancelThread/Reason set to 1 rather than
                        // through an error message.
                        oClientInfo.oSessionCache.gbSetValue("TimerService", "CancelThread", "Reason", 1);
                    }
                }
            }
            catch (Exception ex)
            {
                // A ThreadAbortException is logged only when the handler exists and has bLogInfo
                // set. Any other exception is logged twice (short message with folder id, then
                // full text) and added to oErrors.
                if(!(ex is ThreadAbortException) || (!MailClient.IsNull() && MailClient.bLogInfo))
                {
                    oClientInfo.LogSysEvent("Error SyncFolder: " + lFolderID + " " + ex.Message, wfEnumEventLogEntryTypes.Error);
                    oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                    oClientInfo.oErrors.bAdd(ex.Message);
                }
            }
            finally
            {
                // Logs out first, then unlocks. The lock is released even when login or sync
                // failed, so a failed worker does not block the account until the stale-lock
                // timeout.
                if(!MailClient.IsNull())
                    MailClient.gbLogout(true);

                mUnlockMainFolder(oClientInfo, lFolderID);
            }
        }

        /// <summary>
        /// Refreshes the account's folder tree synchronously, under the same main-folder lock as
        /// sync. Unlike the background variant, a busy lock or a missing main folder is reported as
        /// a translated error and false. Returns the handler's result when login succeeds,
        /// otherwise false. Exceptions inside the connected section are logged and also end in
        /// false.
        /// </summary>
        public bool gbRefreshFolderStructure(ClientInfo oClientInfo, int lFolderID, DynamicObject oParams)
        {
            try
            {
                int lMainFolderID = 0;
                if(mbMainFolderIsLocked(oClientInfo, lFolderID, out lMainFolderID))
                {
                    oClientInfo.oErrors.bAdd(OutDict.gsTranslate(oClientInfo, "Der Aktualisierungsvorgang wurde bereits angestoßen. Bitte versuchen Sie es später noch einmal."));
                    return false;
                }
                if(lMainFolderID == 0)
                {
                    oClientInfo.oErrors.bAdd(OutDict.gsTranslate(oClientInfo, "Dieser Ordner befindet sich aktuell nicht in der Baumstruktur."));
                    return false;
                }

                // Locks before connecting. The inner finally releases the lock whatever the
                // handler does, including the early return from the login branch.
                mLockFolder(oClientInfo, lMainFolderID);
                ImapHandler MailClient = null;

                try
                {
                    DynamicObject oFolder = FolderFunctionsImap.goLoadFolderProperties(oClientInfo, lFolderID);
                    MailClient = new ImapHandler(oClientInfo);
                    if(MailClient.gbLogin(oFolder))
                        return MailClient.gbRefreshFolderStructure(oFolder, lMainFolderID);

                }
                catch (Exception ex)
                {
                    oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                    oClientInfo.oErrors.bAdd(ex.Message);
                }
                finally
                {
                    if(!MailClient.IsNull())
                        MailClient.gbLogout(true);

                    mUnlockMainFolder(oClientInfo, lFolderID);
                }
            }
            catch (Exception ex)
            {
                // Reached only for failures before the inner try, such as in the lock check or the
                // lock write. The lock is cleared here too.
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(ex.Message);
                mUnlockMainFolder(oClientInfo, lFolderID);
                return false;
            }

            return false;
        }

        /// <summary>
        /// Background variant of the structure refresh with the same lock rules as
        /// gbSyncFolderMails. Returns true when skipped (no rebuilt client, locked, or no main
        /// folder) as well as when queued.
        /// </summary>
        public bool gbStartRefreshFolderStructure(ClientInfo oClientInfo, int lFolderID, DynamicObject oParams)
        {
            try
            {
                ClientInfo oClient = mGetClientInfo(oClientInfo);
                if(oClient.IsNull())
                    return true;

                int lMainFolderID = 0;
                if(mbMainFolderIsLocked(oClientInfo, lFolderID, out lMainFolderID))
                    return true;

                if(lMainFolderID == 0) 
                    return true;

                //'Ordner/Hauptordner des IMAP-Accounts wird gesperrt
                mLockFolder(oClientInfo, lMainFolderID);
                // Passes the already resolved main folder id as index 2, so the worker hands it
                // straight to the handler.
                object[] args = { oClient, lFolderID, lMainFolderID };
                ThreadPool.QueueUserWorkItem(_RefreshFolderStructure, args);
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(ex.Message);
                mUnlockMainFolder(oClientInfo, lFolderID);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Worker for gbStartRefreshFolderStructure. Errors go to the rebuilt ClientInfo passed in,
        /// not to the original caller's, and the lock is released in finally whether or not login
        /// succeeded.
        /// </summary>
        private void _RefreshFolderStructure(object args)
        {
            ImapHandler MailClient = null;
            ClientInfo oClientInfo = null;
            int lFolderID = 0;
            int lMainFolderID = 0;

            try
            {
                Array oParams = (Array)args;
                oClientInfo = (ClientInfo)oParams.GetValue(0);
                lFolderID = (int)oParams.GetValue(1);
                lMainFolderID = (int)oParams.GetValue(2);

                DynamicObject oFolder = FolderFunctionsImap.goLoadFolderProperties(oClientInfo, lFolderID);
                MailClient = new ImapHandler(oClientInfo);
                if(MailClient.gbLogin(oFolder))
                    MailClient.gbRefreshFolderStructure(oFolder, lMainFolderID);
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(ex.Message);
            }
            finally
            {
                if(!MailClient.IsNull())
                    MailClient.gbLogout(true);

                mUnlockMainFolder(oClientInfo, lFolderID);
            }
        }

        /// <summary>
        /// Creates a server folder named by oParams' MailFolderName for the ERP folder record
        /// lInsertFolderID. When creation returns false or throws, an EntityDelete after-event is
        /// raised for the IncomeFolders entity with lInsertFolderID. If that event returns false,
        /// its message is added to oErrors as well.
        /// </summary>
        public bool gbInsertFolder(ClientInfo oClientInfo, int lBaseFolderID, int lInsertFolderID, int lInsertMode, DynamicObject oParams)
        {
            try
            {
                // mbInsertFolder has no catch of its own, so any exception from it lands in the
                // catch below and also raises the EntityDelete event.
                bool bResult = mbInsertFolder(oClientInfo, lBaseFolderID, lInsertFolderID, lInsertMode, oParams.get_sProp("MailFolderName", ""));
                if(!bResult)
                {
                    string sDeleteMsg = null;
                    if(!OutEvents.gbRaiseAfterEvent(oClientInfo, "EntityDelete", "IncomeFolders", lInsertFolderID.ToString(), ref sDeleteMsg))
                        oClientInfo.oErrors.bAdd(sDeleteMsg);
                }

                return bResult;
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(ex.Message);

                string sMsg = null;
                if(!OutEvents.gbRaiseAfterEvent(oClientInfo, "EntityDelete", "IncomeFolders", lInsertFolderID.ToString(), ref sMsg))
                    oClientInfo.oErrors.bAdd(sMsg);

                return false;
            }
        }

        /// <summary>
        /// Checks the new name, picks the parent path and asks the handler to create
        /// sInsertFolderName under it. Returns false when login fails or when the mode rules reject
        /// the base folder. It also returns false when the name contains the server's folder
        /// delimiter: with delimiter "/", the name "a/b" would describe a nested path instead of
        /// one folder.
        /// </summary>
        private bool mbInsertFolder(ClientInfo oClientInfo, int lBaseFolderID, int lInsertFolderID, int lInsertMode, string sInsertFolderName)
        {
            ImapHandler MailClient = null;

            try
            {
                DynamicObject oFolder = FolderFunctionsImap.goLoadFolderProperties(oClientInfo, lBaseFolderID);
                MailClient = new ImapHandler(oClientInfo);
                if(MailClient.gbLogin(oFolder))
                {
                    string sDelimiter = MailClient.FolderDelimiter;
                    if(sInsertFolderName.Contains(sDelimiter))
                    {
                        oClientInfo.oErrors.bAdd(string.Format(OutDict.gsTranslate(oClientInfo, "Ordnername '{0}' ist ungültig"), sInsertFolderName));
                        return false;
                    }

                    string sBaseFolderName = null;
                    // Mode 3 uses the base folder itself as the parent. Any other mode rejects a
                    // base folder whose MailFolderType is exactly "mfIMAP". Otherwise it moves up
                    // to the main folder and reloads its properties, so both the parent path and
                    // the lBaseFolderID passed on refer to that main folder.
                    switch (lInsertMode)
                    {
                        case 3:
                            sBaseFolderName = oFolder.get_sProp("ImapFolderName", "");
                            break;
                        default:
                            string sMailFolderType = OutSqlMethods.gsGetDBValue(oClientInfo, "MailFolderType", "tdMailFolders", "MailFolderID=" + lBaseFolderID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                            if(string.Equals(sMailFolderType, "mfIMAP"))
                            {
                                oClientInfo.oErrors.bAdd(0, OutDict.gsTranslate(oClientInfo, "Ordner sollten nur als Unterordner einem IMAP-Hauptpostfach zugewiesen werden dürfen"), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                                return false;
                            }
                            lBaseFolderID = FolderFunctionsImap.glGetMainFolder(oClientInfo, lBaseFolderID);
                            oFolder = FolderFunctionsImap.goLoadFolderProperties(oClientInfo, lBaseFolderID);
                            sBaseFolderName = oFolder.get_sProp("ImapFolderName", "");
                            break;
                    }

                    // In the default branch, lBaseFolderID has been replaced by the main folder id
                    // at this point.
                    return MailClient.gbCreateFolder(lBaseFolderID, sBaseFolderName, lInsertFolderID, sInsertFolderName);
                }
            }
            finally
            {
                if(!MailClient.IsNull())
                    MailClient.gbLogout(true);
            }

            return false;
        }

        /// <summary>
        /// Deletes the server folder behind an ERP folder record. Any exception is logged in full,
        /// but the user sees only a generic translated message.
        /// </summary>
        public bool gbDeleteFolder(ClientInfo oClientInfo, int lFolderID, DynamicObject oParams)
        {
            try
            {
                return mbDeleteFolder(oClientInfo, lFolderID);
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(OutDict.gsTranslate(oClientInfo, "Der Ordner kann nicht gelöscht werden"));
                return false;
            }
        }

        /// <summary>
        /// Refuses deletion in three cases, each with a translated message: the folder is stored as
        /// IMAPOutgoingMailFolderID of an existing folder, the server folder still holds messages,
        /// or it still has subfolders. Otherwise it deletes only the server folder and changes no
        /// database row. Returns true after deletion, false on refusal or failed login; exceptions
        /// escape to gbDeleteFolder.
        /// </summary>
        private bool mbDeleteFolder(ClientInfo oClientInfo, int lFolderID)
        {
            ImapHandler MailClient = null;

            try
            {
                DynamicObject oFolder = FolderFunctionsImap.goLoadFolderProperties(oClientInfo, lFolderID);
                string sFolderName = oFolder.get_sProp("ImapFolderName", "");
                // Looks up in the property table which folder, if any, names this folder as its
                // IMAPOutgoingMailFolderID. A result of 0 means no such folder.
                int lSentFolderID = OutSqlMethods.glGetDBValue(oClientInfo, "MailFolderID", "tdMailFolderProperties", "PropertyName='IMAPOutgoingMailFolderID' AND PropertyValue=" + dorrador.Sys.Data.Extensions.gs2Sql(lFolderID), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                // The property row alone is not enough: the referencing folder must still exist in
                // tdMailFolders. This keeps leftover properties of removed folders from blocking
                // deletion.
                if(lSentFolderID > 0 && OutSqlMethods.gbDBExists(oClientInfo, "MailFolderID", "tdMailFolders", "MailFolderID=" + lSentFolderID, PublicEnums.wfEnumDataSources.wfDataSourceData))
                {
                    // oFolder is replaced only to read the referencing folder's EMail for the
                    // message, and the method returns straight after.
                    oFolder = FolderFunctionsImap.goLoadFolderProperties(oClientInfo, lSentFolderID);
                    oClientInfo.oErrors.bAdd(string.Format(OutDict.gsTranslate(oClientInfo, "Der Ordner '{0}' ist beim Postausgang '{1}' als Gesendet-Postfach hinterlegt und kann deshalb nicht enfernt werden."), sFolderName, oFolder.get_sProp("EMail", "")));
                    return false;
                }

                MailClient = new ImapHandler(oClientInfo);
                if(MailClient.gbLogin(oFolder))
                {
                    ImapFolder oIMAPFolder = MailClient.GetFolderInfo(sFolderName);
                    // TotalMessageCount comes from the server's folder info, so mails on the
                    // server that are missing from the database also block deletion.
                    if(oIMAPFolder.TotalMessageCount > 0)
                    {
                        oClientInfo.oErrors.bAdd(string.Format(OutDict.gsTranslate(oClientInfo, "Der Ordner '{0}' enthält noch E-Mails und kann deshalb nicht enfernt werden."), sFolderName));
                        return false;
                    }
                    else if(MailClient.gbHasSubFolders(sFolderName))
                    {
                        oClientInfo.oErrors.bAdd(string.Format(OutDict.gsTranslate(oClientInfo, "Der Ordner '{0}' enthält noch Unterordner und kann deshalb nicht enfernt werden."), sFolderName));
                        return false;
                    }
                    else
                        MailClient.DeleteFolder(sFolderName);
                }
                else
                    return false;
            }
            finally
            {
                if(!MailClient.IsNull())
                    MailClient.gbLogout(true);
            }

            return true;
        }

        /// <summary>
        /// Renames the server folder and updates its database record. Exceptions are logged and
        /// replaced by a generic translated error.
        /// </summary>
        public bool gbRenameFolder(ClientInfo oClientInfo, int lFolderID, string sNewFolderName, DynamicObject oParams)
        {
            try
            {
                return mbRenameFolder(oClientInfo, lFolderID, sNewFolderName);
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(OutDict.gsTranslate(oClientInfo, "Der Ordner kann nicht umbenannt werden"));
                return false;
            }
        }

        /// <summary>
        /// Checks on the server whether sFolderName exists, using the account settings of
        /// lBaseFolderID. Returns false on any failure.
        /// </summary>
        public bool gbFolderExists(ClientInfo oClientInfo, int lBaseFolderID, string sFolderName)
        {
            try
            {
                return mbFolderExists(oClientInfo, lBaseFolderID, sFolderName);
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(ex.Message);
            }

            return false;
        }

        private bool mbFolderExists(ClientInfo oClientInfo, int lBaseFolderID, string sFolderName)
        {
            // An empty or null name returns false without opening a connection.
            if(string.IsNullOrEmpty(sFolderName))
                return false;

            ImapHandler MailClient = null;

            try
            {
                DynamicObject oFolder = FolderFunctionsImap.goLoadFolderProperties(oClientInfo, lBaseFolderID);
                MailClient = new ImapHandler(oClientInfo);
                if(MailClient.gbLogin(oFolder))
                    return MailClient.bFolderExists(sFolderName);
            }
            finally
            {
                if(!MailClient.IsNull())
                    MailClient.gbLogout(true);
            }

            return false;
        }

        /// <summary>
        /// Returns the handler's subfolder names below sFolderName. Returns null when login fails
        /// or an exception is caught, so callers must check for null, unlike goGetImapFolders,
        /// which returns an empty dictionary.
        /// </summary>
        public List<string> goGetImapSubFolders(ClientInfo oClientInfo, int lBaseFolderID, string sFolderName)
        {
            ImapHandler MailClient = null;
            try
            {
                DynamicObject oFolder = FolderFunctionsImap.goLoadFolderProperties(oClientInfo, lBaseFolderID);
                MailClient = new ImapHandler(oClientInfo);
                if(MailClient.gbLogin(oFolder))
                    return MailClient.GetImapSubFolders(sFolderName);
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(ex.Message);
            }
            finally
            {
                if(!MailClient.IsNull())
                    MailClient.gbLogout(true);
            }
            return null;
        }

        /// <summary>
        /// Queues subscription changes. Each key is a server folder name; a true value subscribes
        /// it and a false value unsubscribes it. Unlike the other background starters, it is
        /// static, passes the caller's own ClientInfo without rebuilding it, and takes no folder
        /// lock. True means only that the work item was queued.
        /// </summary>
        public static bool gbManageFolders(ClientInfo oClientInfo, int lFolderID, Dictionary<string, bool> oFolders)
        {
            try
            {
                object[] args = { oClientInfo, lFolderID, oFolders };
                ThreadPool.QueueUserWorkItem(mManageFolders, args);
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(ex.Message);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Skips names the handler does not report as existing, without any message. A failure on
        /// one folder is logged but not added to oErrors, and the loop moves on to the next name.
        /// Failures outside the loop are logged and added to oErrors.
        /// </summary>
        private static void mManageFolders(object args)
        {
            ImapHandler MailClient = null;
            // The arguments are unpacked before the try block, so the array built by
            // gbManageFolders must match this layout exactly.
            Array oParams = (Array)args;
            ClientInfo oClientInfo = (ClientInfo)oParams.GetValue(0);
            int iFolderID = (int)oParams.GetValue(1);
            Dictionary<string, bool> oFolders = (Dictionary<string, bool>)oParams.GetValue(2);

            try
            {
                DynamicObject oFolder = FolderFunctionsImap.goLoadFolderProperties(oClientInfo, iFolderID);
                MailClient = new ImapHandler(oClientInfo);
                if(MailClient.gbLogin(oFolder))
                {
                    foreach(string sFolderName in oFolders.Keys)
                    {
                        if(MailClient.bFolderExists(sFolderName))
                        {
                            try
                            {
                                if(oFolders[sFolderName]) MailClient.Subscribe(sFolderName);
                                else MailClient.Unsubscribe(sFolderName);
                            }
                            catch(Exception ex)
                            {
                                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(ex.Message);
            }
            finally
            {
                if(!MailClient.IsNull())
                    MailClient.gbLogout(true);
            }
        }

        /// <summary>
        /// Returns the handler's folder property list, keyed by folder name. After a failed login
        /// or a caught exception it returns an empty dictionary rather than null, so callers can
        /// iterate without checking.
        /// </summary>
        public static Dictionary<string, ImapFolderProperties> goGetImapFolders(ClientInfo oClientInfo, int lBaseFolderID)
        {
            ImapHandler MailClient = null;
            Dictionary<string, ImapFolderProperties> oSubFolders = null;
            try
            {
                DynamicObject oFolder = FolderFunctionsImap.goLoadFolderProperties(oClientInfo, lBaseFolderID);
                MailClient = new ImapHandler(oClientInfo);
                if(MailClient.gbLogin(oFolder))
                    oSubFolders = MailClient.GetFolderPropertiesList();
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(ex.Message);
            }
            finally
            {
                if(!MailClient.IsNull())
                    MailClient.gbLogout(true);
            }

            if(oSubFolders.IsNull()) return new Dictionary<string, ImapFolderProperties>();
            return oSubFolders;
        }

        /// <summary>
        /// Renames a server folder within its parent, then writes the new path to the folder
        /// properties and the new name and path to tdMailFolders. Refuses names that contain the
        /// delimiter, target paths that already exist, and folders that have subfolders. Returns
        /// false on refusal or failed login; exceptions from the server or database steps escape to
        /// gbRenameFolder.
        /// </summary>
        private bool mbRenameFolder(ClientInfo oClientInfo, int lFolderID, string sNewFolderName)
        {
            ImapHandler MailClient = null;

            try
            {
                DynamicObject oFolder = FolderFunctionsImap.goLoadFolderProperties(oClientInfo, lFolderID);
                MailClient = new ImapHandler(oClientInfo);
                if(MailClient.gbLogin(oFolder))
                {
                    string sDelimiter = MailClient.FolderDelimiter;
                    if(sNewFolderName.Contains(sDelimiter))
                    {
                        oClientInfo.oErrors.bAdd(string.Format(OutDict.gsTranslate(oClientInfo, "Ordnername '{0}' ist ungültig"), sNewFolderName));
                        return false;
                    }

                    string sOldFolderName = oFolder.get_sProp("ImapFolderName", "");
                    // Only the last path segment changes. Example with delimiter "/": old
                    // "INBOX/Projects/Old" and new name "New" give LastIndexOf = 14; Remove keeps
                    // "INBOX/Projects" and Join gives "INBOX/Projects/New". An old name with no
                    // delimiter, such as "Archive", simply becomes "New".
                    int lIndex = sOldFolderName.LastIndexOf(sDelimiter);
                    string sRenamedFolder = null;
                    if(lIndex != -1) sRenamedFolder = string.Join(sDelimiter, new string[] { sOldFolderName.Remove(lIndex), sNewFolderName });
                    else sRenamedFolder = sNewFolderName;

                    //'Wenn der umbenannte Ordner bereits existiert, kann er nicht überschrieben werden.
                    if(MailClient.bFolderExists(sRenamedFolder))
                    {
                        oClientInfo.oErrors.bAdd(string.Format(OutDict.gsTranslate(oClientInfo, "Ordner '{0}' ist bereits vorhanden"), sRenamedFolder));
                        return false;
                    }

                    //'Wenn der Ordner, der umbenannt werden soll, Unterordner enthält, dann gibt es die Kollision..
                    if(MailClient.gbHasSubFolders(sOldFolderName))
                    {
                        oClientInfo.oErrors.bAdd(string.Format(OutDict.gsTranslate(oClientInfo, "Der Ordner '{0}' enthält noch Unterordner"), sOldFolderName));
                        return false;
                    }

                    // The steps run in this order: the server rename first, then the
                    // ImapFolderName property, then the tdMailFolders row. The database is
                    // therefore written only after the server accepted the rename.
                    MailClient.RenameFolder(sOldFolderName, sRenamedFolder);
                    FolderFunctionsImap.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "ImapFolderName", sRenamedFolder);
                    // MailFolderName gets the bare new name and MailFolderDesc gets the full
                    // server path, for example "New" and "INBOX/Projects/New".
                    string sSql = "MailFolderName=" + dorrador.Sys.Data.Extensions.gs2Sql(sNewFolderName) + ",MailFolderDesc=" + dorrador.Sys.Data.Extensions.gs2Sql(sRenamedFolder);
                    OutSqlMethods2.glDBUpdate(oClientInfo, "tdMailFolders", sSql, "MailFolderID=" + lFolderID.ToString());

                }
                else return false;
            }
            finally
            {
                if(!MailClient.IsNull())
                    MailClient.gbLogout(true);
            }

            return true;
        }

        /// <summary>
        /// Unpacks a five-element array (ClientInfo, base id, insert id, mode, DynamicObject
        /// holding MailFolderName) and forwards it to the typed overload.
        /// </summary>
        private bool mbInsertFolder(object args)
        {
            Array oInfo = (Array)args;
            ClientInfo oClientInfo = (ClientInfo)oInfo.GetValue(0);
            int lBaseFolderID = (int)oInfo.GetValue(1);
            int lInsertFolderID = (int)oInfo.GetValue(2);
            int lInsertMode = (int)oInfo.GetValue(3);
            DynamicObject oFolder = (DynamicObject)oInfo.GetValue(4);

            return mbInsertFolder(oClientInfo, lBaseFolderID, lInsertFolderID, lInsertMode, oFolder.get_sProp("MailFolderName", ""));
        }

        /// <summary>
        /// Work-item wrapper with a void signature; it discards the bool result.
        /// </summary>
        private void _InsertFolder(object args)
        {
            mbInsertFolder(args);
        }

        /// <summary>
        /// Deletes several mails on the server by database id. It can also move them to the
        /// account's trash folder or fully delete them in the database. MoveToTrash takes
        /// precedence over DeleteComplete; with neither set, only the server side is handled.
        /// Returns false for folder id 0 or an empty id list, and true otherwise, even when login
        /// fails or an exception is caught.
        /// </summary>
        public bool gbDeleteMails(ClientInfo oClientInfo, int lFolderID, string sMailIDs, DynamicObject oParams)
        {
            if(lFolderID == 0) 
                return false;

            ImapHandler MailClient = null;
            try
            {
                //'LocalFolder als Default
                if(string.IsNullOrEmpty(sMailIDs) && !oParams.IsNull() && oParams.get_bProp("AllFolderMails", false))
                    sMailIDs = FolderFunctions.gsGetFolderMailIDs(oClientInfo, lFolderID);

                // An empty list together with AllFolderMails is filled with all of the folder's
                // mail ids from the database. A list that is still empty ends here with false,
                // before any connection.
                if(string.IsNullOrEmpty(sMailIDs)) return false;
                DynamicObject folder = FolderFunctionsImap.goLoadFolderProperties(oClientInfo, lFolderID);
                MailClient = new ImapHandler(oClientInfo);
                if(MailClient.bTryLoginSelectFolder(folder, 3))
                {
                    // The owner account and its deleted-items folder are looked up once, before
                    // the loop, and reused for every mail.
                    string sAccount = DBFunctions.gsGetMailFolderOwner(oClientInfo, lFolderID);
                    int lDeleteMailFolderID = FolderFunctions.glGetDeletedFolder(oClientInfo, sAccount);
                    bool bMoveToTrash = false;
                    bool bDeleteComplete = false;

                    if(!oParams.IsNull())
                    {
                        bMoveToTrash = oParams.get_bProp("MoveToTrash", false);
                        if(!bMoveToTrash)
                            bDeleteComplete = oParams.get_bProp("DeleteComplete", false);
                    }

                    // Ids are separated by ';': "12;15" processes 12 and then 15. Each part is
                    // converted with glCInt, and the same number is passed to bDeleteMessage(int)
                    // and to the database calls.
                    foreach(string sMailID in sMailIDs.Split(Convert.ToChar(";")))
                    {
                        int nID = DataTypeFunctions.glCInt(sMailID);

                        MailClient.bDeleteMessage(nID);

                        if(bMoveToTrash)
                            DBFunctions.gbMoveToTrash(oClientInfo, nID, lDeleteMailFolderID, sAccount);
                        else if(bDeleteComplete)
                            DBFunctions.gbDeleteMailComplete(oClientInfo, nID, sAccount);
                    }
                    // One expunge after all deletions, not one per mail.
                    MailClient.bExpungeSelectedFolder();
                }
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(ex.Message);
            }
            finally
            {
                if(!MailClient.IsNull())
                    MailClient.gbLogout(true);
            }

            return true;
        }

        /// <summary>
        /// Deletes one message, identified by its provider id string, from lFolderID. It expunges
        /// only if the deletion reported success. Returns true as soon as login and folder
        /// selection succeed, whatever the deletion result. gbMoveMail uses it to remove the source
        /// copy.
        /// </summary>
        internal bool mbDeleteMail(ClientInfo oClientInfo, int lFolderID, string sMessageProviderID)
        {
            if(lFolderID == 0) return false;
            ImapHandler MailClient = null;
            try
            {
                DynamicObject folder = FolderFunctionsImap.goLoadFolderProperties(oClientInfo, lFolderID);
                MailClient = new ImapHandler(oClientInfo);
                if(MailClient.bTryLoginSelectFolder(folder, 3))
                {
                    if(MailClient.bDeleteMessage(sMessageProviderID))
                        MailClient.bExpungeSelectedFolder();
                    return true;
                }
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(ex.Message);
            }
            finally
            {
                if(!MailClient.IsNull())
                    MailClient.gbLogout(true);
            }
            return false;
        }

        /// <summary>
        /// Deletes one mail on the server. If oParams contains MoveToTrash or DeleteComplete, it
        /// then updates the database the same way as gbDeleteMails. Returns true once login and
        /// selection succeed; returns false for folder id 0, a failed login or a caught exception.
        /// </summary>
        public bool gbDeleteMail(ClientInfo oClientInfo, int lFolderID, int lMailID, DynamicObject oParams)
        {
            if(lFolderID == 0) return false;
            ImapHandler MailClient = null;
            try
            {
                DynamicObject oFolder = FolderFunctionsImap.goLoadFolderProperties(oClientInfo, lFolderID);
                MailClient = new ImapHandler(oClientInfo);
                if(MailClient.bTryLoginSelectFolder(oFolder, 3))
                {
                    string sMessageProviderID = null;

                    //' um Zeit zu sparen wird eine verschoben Mail bereits mit der richtige MessageProviderID im Parameter übergeben
                    if(!oParams.IsNull() && oParams.bPropExists("MailMessageProviderID"))
                    {
                        sMessageProviderID = oParams.get_sProp("MailMessageProviderID", "");
                    }
                    else
                    {
                        //'post(queue)client hat nicht die message-uid gesichert, wird aus der DB entnommen.
                        sMessageProviderID = DBFunctions.gsGetMailMessageProviderID(oClientInfo, lMailID);
                    }

                    // A false result from bDeleteMessage skips the expunge.
                    if(MailClient.bDeleteMessage(sMessageProviderID))
                        MailClient.bExpungeSelectedFolder();

                    // The keys are checked first so that the owner lookup is skipped when no
                    // database action is wanted. When both values are true, MoveToTrash wins.
                    if(!oParams.IsNull() && (oParams.bPropExists("MoveToTrash") || oParams.bPropExists("DeleteComplete")))
                    {
                        string sAccount = DBFunctions.gsGetMailFolderOwner(oClientInfo, lFolderID);

                        if(oParams.get_bProp("MoveToTrash", false))
                            DBFunctions.gbMoveToTrash(oClientInfo, lMailID, FolderFunctions.glGetDeletedFolder(oClientInfo, sAccount), sAccount);
                        else if(oParams.get_bProp("DeleteComplete", false))
                            DBFunctions.gbDeleteMailComplete(oClientInfo, lMailID, sAccount);
                    }

                    return true;
                }
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(ex.Message);
            }
            finally
            {
                if(!MailClient.IsNull())
                    MailClient.gbLogout(true);
            }

            return false;
        }

        /// <summary>
        /// Unpacks the array built by gbStartDeleteMail in this order: ClientInfo, folder id, mail
        /// id, DynamicObject.
        /// </summary>
        private void _DeleteMail(object args)
        {
            Array oParams = (Array)args;
            ClientInfo oClientInfo = (ClientInfo)oParams.GetValue(0);
            int lFolderID = (int)oParams.GetValue(1);
            int lMailID = (int)oParams.GetValue(2);
            DynamicObject oArguments = (DynamicObject)oParams.GetValue(3);

            gbDeleteMail(oClientInfo, lFolderID, lMailID, oArguments);
        }

        /// <summary>
        /// Unpacks the array built by gbStartDeleteMails in this order: ClientInfo, folder id,
        /// ';'-separated id string, DynamicObject.
        /// </summary>
        private void _DeleteMails(object args)
        {
            Array oParams = (Array)args;
            ClientInfo oClientInfo = (ClientInfo)oParams.GetValue(0);
            int lFolderID = (int)oParams.GetValue(1);
            string sMailIDs = (string)oParams.GetValue(2);
            DynamicObject oArguments = (DynamicObject)oParams.GetValue(3);

            gbDeleteMails(oClientInfo, lFolderID, sMailIDs, oArguments);
        }

        /// <summary>
        /// Moves or copies one mail by uploading it into the destination folder. For a move out of
        /// a folder whose type name starts with "mfIMAP", it then deletes the source copy by its
        /// provider id. Move and SourceFolderID are written into oParams (a new object when null),
        /// so a DynamicObject passed in by the caller is changed. Returns the upload result for
        /// copies and other sources; otherwise it returns mbDeleteMail's result.
        /// </summary>
        public bool gbMoveMail(ClientInfo oClientInfo, int lSourceFolderID, int lDestinationFolderID, int lMailID, DynamicObject oParams)
        {
            if(oParams.IsNull()) oParams = new DynamicObject();
            oParams.set_Prop("Move", lDestinationFolderID);
            oParams.set_Prop("SourceFolderID", lSourceFolderID);
            string sMessageProviderID = null;

            // With CopyMail set, no provider id is read, so the source is never deleted.
            if(!oParams.get_bProp("CopyMail", false))
            {
                //'Wenn Mail in einem IMAP-Postfach liegt, MessageProviderID beim Löschen aus der DB holen
                if(FolderFunctions.gsGetFolderTypeName(oClientInfo, lSourceFolderID).StartsWith("mfIMAP"))
                    sMessageProviderID = DBFunctions.gsGetMailMessageProviderID(oClientInfo, lMailID);
            }

            // The provider id is read before the upload. The source copy is deleted only after the
            // upload reports success, so a failed upload leaves the original in place.
            if(gbUploadMail(oClientInfo, lDestinationFolderID, lMailID, oParams))
            {
                if(!string.IsNullOrEmpty(sMessageProviderID))
                    return mbDeleteMail(oClientInfo, lSourceFolderID, sMessageProviderID);
                else
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Moves mails on the server from the source folder to the destination folder. A single id
        /// goes through bMoveMessage, and its result is returned. Several ids are moved in one
        /// bMoveMessage2 call when bCheckServerUniqueIdPlusExtension is true. When that check is
        /// false or the batch call fails, each id goes through bMoveMessage in turn. The multi-id
        /// path returns true regardless of individual results, and equal source and destination ids
        /// return false at once.
        /// </summary>
        public bool gbMoveMails(ClientInfo oClientInfo, int lSourceFolderID, int lDestinationFolderID, string sMailIDs, DynamicObject oParams)
        {
            if(lSourceFolderID == lDestinationFolderID)
                return false;

            ImapHandler MailClient = null;
            try
            {
                // A null oParams is replaced by an empty object. In that case AllFolderMails
                // cannot apply; only a supplied oParams can ask for all folder mails.
                if(oParams.IsNull())
                {
                    oParams = new DynamicObject();
                }
                else
                {
                    if(string.IsNullOrEmpty(sMailIDs) && oParams.get_bProp("AllFolderMails", false))
                        sMailIDs = FolderFunctions.gsGetFolderMailIDs(oClientInfo, lSourceFolderID);
                }

                DynamicObject sourceFolder = FolderFunctionsImap.goLoadFolderProperties(oClientInfo, lSourceFolderID);
                DynamicObject targetFolder = FolderFunctionsImap.goLoadFolderProperties(oClientInfo, lDestinationFolderID);
                MailClient = new ImapHandler(oClientInfo);
                // Logs in with the source folder's settings through bTryLogin; unlike the delete
                // and upload methods, no folder is selected here.
                if(MailClient.bTryLogin(sourceFolder, 3))
                {
                    string [] lMailIDs = sMailIDs.Split(Convert.ToChar(";"));
                    bool bHasUidPlus = MailClient.bCheckServerUniqueIdPlusExtension();
                    // The capability result goes into oParams as UniqueIdPlusExtension, which is
                    // passed to every move call below.
                    oParams.set_Prop("UniqueIdPlusExtension", bHasUidPlus);
                    if(lMailIDs.Length == 1)
                        return MailClient.bMoveMessage(sourceFolder, targetFolder, DataTypeFunctions.glCInt(lMailIDs[0]), oParams);
                    else
                    {
                        // bMoveMessage2 is tried only when the capability is present. A false
                        // result from it sends every id through the per-id loop below.
                        if(bHasUidPlus && MailClient.bMoveMessage2(sourceFolder, targetFolder, lMailIDs, oParams))
                        {
                            if(MailClient.bLogInfo)
                            {
                                // Template for the log message. Example: ids "5;6" moved from
                                // INBOX to Archive give "Die Nachrichten 5;6 wurden von INBOX nach
                                // Archive verschoben.", and this filled-in text is what
                                // gsTranslate receives.
                                string sMsg = "Die Nachrichten $1$ wurden von $2$ nach $3$ verschoben.";
                                sMsg = StringFunctions.Replace(sMsg, "$1$", sMailIDs, true);
                                sMsg = StringFunctions.Replace(sMsg, "$2$", sourceFolder.get_sProp("ImapFolderName", ""), true);
                                sMsg = StringFunctions.Replace(sMsg, "$3$", targetFolder.get_sProp("ImapFolderName", ""), true);
                                oClientInfo.LogSysEvent(OutDict.gsTranslate(oClientInfo, sMsg), wfEnumEventLogEntryTypes.Information);
                            }
                        }
                        else
                        {
                            // The per-id loop ignores individual results.
                            foreach(var sMailID in lMailIDs)
                                MailClient.bMoveMessage(sourceFolder, targetFolder, DataTypeFunctions.glCInt(sMailID), oParams);
                        }
                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(ex.Message);
            }
            finally
            {
                if(!MailClient.IsNull())
                    MailClient.gbLogout(true);
            }
            return false;
        }

        /// <summary>
        /// Unpacks the array built by gbStartMoveMail in this order: ClientInfo, source id,
        /// destination id, mail id, DynamicObject.
        /// </summary>
        private void _MoveMail(object args)
        {
            Array oParams = (Array)args;
            ClientInfo oClientInfo = (ClientInfo)oParams.GetValue(0);
            int lSourceFolderID = (int)oParams.GetValue(1);
            int lDestinationFolderID = (int)oParams.GetValue(2);
            int lMailID = (int)oParams.GetValue(3);
            DynamicObject oArguments = (DynamicObject)oParams.GetValue(4);

            gbMoveMail(oClientInfo, lSourceFolderID, lDestinationFolderID, lMailID, oArguments);
        }

        /// <summary>
        /// Unpacks the array built by gbStartMoveMails in this order: ClientInfo, source id,
        /// destination id, id string, DynamicObject.
        /// </summary>
        private void _MoveMails(object args)
        {
            Array oParams = (Array)args;
            ClientInfo oClientInfo = (ClientInfo)oParams.GetValue(0);
            int lSourceFolderID = (int)oParams.GetValue(1);
            int lDestinationFolderID = (int)oParams.GetValue(2);
            string sMailIDs = (string)oParams.GetValue(3);
            DynamicObject oArguments = (DynamicObject)oParams.GetValue(4);

            gbMoveMails(oClientInfo, lSourceFolderID, lDestinationFolderID, sMailIDs, oArguments);
        }

        /// <summary>
        ///'@ lFolderID: MailFolderID des Folders, in den gespeichert werden soll
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lFolderID"></param>
        /// <param name="sMailIDs"></param>
        /// <param name="oParams"></param>
        /// <returns></returns>
        public bool gbStartUploadMails(ClientInfo oClientInfo, int lFolderID, string sMailIDs, DynamicObject oParams)
        {
            try
            {
                // Uploads several mails into lFolderID on a pool thread. With no rebuilt
                // ClientInfo, it runs gbUploadMails synchronously and returns that result. When
                // queued, it returns true at once, and later errors land on the rebuilt
                // ClientInfo.
                if(oClientInfo.IsNull()) return false;
                ClientInfo oClient = mGetClientInfo(oClientInfo);
                if(oClient.IsNull())
                    return gbUploadMails(oClientInfo, lFolderID, sMailIDs, oParams);

                object[] args = { oClient, lFolderID, sMailIDs, oParams };
                ThreadPool.QueueUserWorkItem(_UploadMails, args);
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(ex.Message);
                return false;
            }

            return true;
        }

        /// <summary>
        /// INFO: Kein gbStartUploadMail, das nur asynchron und einen Thread ausführt, da einzelne Mails (z.B. bei UPMailSent) nicht 
        /// zwingenderweise sofort ausgeführt werden müssen und der Anzahl der Threads verhindern soll.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lFolderID"></param>
        /// <param name="lMailID"></param>
        /// <param name="oParams"></param>
        /// <returns></returns>
        public bool gbTryUploadMailAsync(ClientInfo oClientInfo, int lFolderID, int lMailID, DynamicObject oParams)
        {
            try
            {
                // Works like gbStartUploadMail, except that the synchronous fallback's result is
                // ignored. The method returns true on both paths unless an exception is caught.
                if(oClientInfo.IsNull()) return false;
                ClientInfo oClient = mGetClientInfo(oClientInfo);
                if(oClient.IsNull())
                    gbUploadMail(oClientInfo, lFolderID, lMailID, oParams);
                else
                {
                    //'Async und nur 1 mal
                    object[] args = { oClient, lFolderID, lMailID, oParams };
                    ThreadPool.QueueUserWorkItem(_UploadMail, args);
                }
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(ex.Message);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Uploads one database mail into lFolderID, passing 3 to both bTryLoginSelectFolder and
        /// bTryUploadMessage. A folder id or mail id of 0 is rejected without connecting.
        /// </summary>
        public bool gbUploadMail(ClientInfo oClientInfo, int lFolderID, int lMailID, DynamicObject oParams)
        {
            if(lFolderID == 0 || lMailID == 0) return false;
            ImapHandler MailClient = null;
            try
            {
                DynamicObject oFolder = FolderFunctionsImap.goLoadFolderProperties(oClientInfo, lFolderID);
                MailClient = new ImapHandler(oClientInfo);
                if(MailClient.bTryLoginSelectFolder(oFolder, 3))
                    return MailClient.bTryUploadMessage(oFolder, lMailID, oParams, 3);
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(ex.Message);
            }
            finally
            {
                if(!MailClient.IsNull())
                    MailClient.gbLogout(true);
            }

            return false;
        }

        /// <summary>
        /// Unpacks the array built by gbStartUploadMails: ClientInfo, folder id, id string,
        /// DynamicObject.
        /// </summary>
        private void _UploadMails(object args)
        {
            Array oParams = (Array)args;
            ClientInfo oClientInfo = (ClientInfo)oParams.GetValue(0);
            int lFolderID = (int)oParams.GetValue(1);
            string sMailIDs = (string)oParams.GetValue(2);
            DynamicObject oArguments = (DynamicObject)oParams.GetValue(3);

            gbUploadMails(oClientInfo, lFolderID, sMailIDs, oArguments);
        }

        private void _UploadMail(object args)
        {
            Array oParams = (Array)args;
            ClientInfo oClientInfo = (ClientInfo)oParams.GetValue(0);
            int lFolderID = (int)oParams.GetValue(1);
            int lMailID = (int)oParams.GetValue(2);
            DynamicObject oArguments = (DynamicObject)oParams.GetValue(3);
            // A null argument object is replaced first so that the marker below can always be set.
            // When the caller passed a DynamicObject, that same object receives the marker.
            if(oArguments.IsNull()) oArguments = new DynamicObject();

            oArguments.set_Prop("asynchronous", -1);

            gbUploadMail(oClientInfo, lFolderID, lMailID, oArguments);
        }

        /// <summary>
        /// Sends the flags of the listed mails to the server folder. AllFolderMails replaces any
        /// given id list with all of the folder's ids, unlike gbDeleteMails, which uses it only for
        /// an empty list. Runs inline on the caller's ClientInfo when no background client can be
        /// built, otherwise queues the work; returns true in both cases unless setup throws.
        /// </summary>
        public bool gbUploadMailFlags(ClientInfo oClientInfo, int lFolderID, string sMailIDs, DynamicObject oParams)
        {
            try
            {
                if(oClientInfo.IsNull())
                    return false;

                if(!oParams.IsNull() && oParams.get_bProp("AllFolderMails", false))
                    sMailIDs = FolderFunctions.gsGetFolderMailIDs(oClientInfo, lFolderID);

                ClientInfo oClient = mGetClientInfo(oClientInfo);
                object[] args;
                if(oClient.IsNull())
                {
                    args = new object[] { oClientInfo, lFolderID, sMailIDs };
                    _UploadMailFlags(args);
                }
                else
                {
                    args = new object[] { oClient, lFolderID, sMailIDs };
                    ThreadPool.QueueUserWorkItem(_UploadMailFlags, args);
                }
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(ex.Message);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Passes each id to gbUploadMessageFlags with an empty third argument, then expunges the
        /// folder once after the loop. Serves both as a pool worker and as a direct call from
        /// gbUploadMailFlags.
        /// </summary>
        private void _UploadMailFlags(object args)
        {
            ImapHandler MailClient = null;
            ClientInfo oClientInfo = null;

            try
            {
                Array oParams = (Array)args;
                oClientInfo = (ClientInfo)oParams.GetValue(0);
                int lFolderID = (int)oParams.GetValue(1);
                string sMailIDs = (string)oParams.GetValue(2);
                DynamicObject oFolder = FolderFunctionsImap.goLoadFolderProperties(oClientInfo, lFolderID);
                MailClient = new ImapHandler(oClientInfo);
                if(MailClient.bTryLoginSelectFolder(oFolder, 3))
                {
                    // Example: "7;8;9" gives three flag uploads, for 7, 8 and 9.
                    string[] sMailIDArr = sMailIDs.Split(Convert.ToChar(";"));
                    foreach(string sMailID in sMailIDArr)
                        MailClient.gbUploadMessageFlags(oFolder, DataTypeFunctions.glCInt(sMailID), "");

                    MailClient.bExpungeSelectedFolder();
                }
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(ex.Message);
            }
            finally
            {
                if(!MailClient.IsNull())
                    MailClient.gbLogout(true);
            }
        }

        /// <summary>
        /// Resolves the main folder of lFolderID and locks that folder instead of lFolderID itself.
        /// </summary>
        private void mLockMainFolder(ClientInfo oClientInfo, int lFolderID)
        {
            int lMainFolderID = FolderFunctionsImap.glGetMainFolder(oClientInfo, lFolderID);
            mLockFolder(oClientInfo, lMainFolderID);
        }

        /// <summary>
        /// Writes the lock as two folder properties: SyncFolderInProgress = "-1" and a start time
        /// made of the short date plus the short time in the current culture. mbMainFolderIsLocked
        /// reads that text back with gdtCDate, so only minute precision is kept.
        /// </summary>
        private void mLockFolder(ClientInfo oClientInfo, int lFolderID)
        {
            FolderFunctionsImap.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "SyncFolderInProgress", "-1");
            FolderFunctionsImap.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "SyncFolderStartTime", DateTime.Now.ToShortDateString() + " " + DateTime.Now.ToShortTimeString());
        }

        /// <summary>
        /// Clears the lock by setting SyncFolderInProgress to "0" and deleting the folder's
        /// AutoSynchronProcess and AutoSynchronStart property rows. SyncFolderStartTime stays as it
        /// is; it is read only while the flag is set.
        /// </summary>
        private void mUnlockFolder(ClientInfo oClientInfo, int lFolderID)
        {
            FolderFunctionsImap.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "SyncFolderInProgress", "0");
            OutSqlMethods2.glDBDelete(oClientInfo, "tdMailFolderProperties", "PropertyName IN ('AutoSynchronProcess','AutoSynchronStart') AND MailFolderID=" + lFolderID.ToString());
        }

        /// <summary>
        /// Callers pass the folder id they were given, so unlocking resolves to the same main
        /// folder that the lock used.
        /// </summary>
        private void mUnlockMainFolder(ClientInfo oClientInfo, int lFolderID)
        {
            int lMainFolderID = FolderFunctionsImap.glGetMainFolder(oClientInfo, lFolderID);
            mUnlockFolder(oClientInfo, lMainFolderID);
        }

        /// <summary>
        /// Reports whether the main folder of lFolderId holds a live lock. The main folder id is
        /// returned through the out parameter even when the folder is free, so callers can lock it
        /// next. A lock whose start time reads as a date and is at least MailSynchronTime minutes
        /// old is cleared here and reported as free. A lock whose start time cannot be read stays
        /// in force until it is unlocked.
        /// </summary>
        private bool mbMainFolderIsLocked(ClientInfo oClientInfo, int lFolderId, out int lMainFolderID)
        {
            lMainFolderID = FolderFunctionsImap.glGetMainFolder(oClientInfo, lFolderId);
            bool bIsLocked = DataTypeFunctions.gbCBool(FolderFunctions.gsGetMailFolderProperty(oClientInfo, lMainFolderID, "SyncFolderInProgress"));
            if(bIsLocked)
            {
                DateTime dtStartTime = DataTypeFunctions.gdtCDate(FolderFunctions.gsGetMailFolderProperty(oClientInfo, lMainFolderID, "SyncFolderStartTime"));
                if(DataTypeFunctions.gbDate(dtStartTime))
                {
                    int iMaxMinutes = DataTypeFunctions.glCInt(OutSettings.gsGetSetting(oClientInfo, "MailSynchronTime", "30"));
                    // Settings below 5 fall back to 30. Example: MailSynchronTime "3" gives 30 and
                    // "45" gives 45. With 30 minutes, a lock started at 10:00 counts as stale from
                    // 10:30 on.
                    if(iMaxMinutes < 5) iMaxMinutes = 30;

                    //'Sperre wird entfernt, wenn länger als X Minuten
                    if(dtStartTime.AddMinutes(iMaxMinutes) <= DateTime.Now)
                    {
                        mUnlockFolder(oClientInfo, lMainFolderID);
                        return false;
                    }
                }
            }

            return bIsLocked;
        }

        /// <summary>
        /// Background wrapper for gbDeleteMail. Falls back to a synchronous call and returns its
        /// result when no ClientInfo can be rebuilt; otherwise it returns true after queuing.
        /// </summary>
        public bool gbStartDeleteMail(ClientInfo oClientInfo, int lFolderID, int lMailID, DynamicObject oParams)
        {
            try
            {
                if(oClientInfo.IsNull()) return false;
                ClientInfo oClient = mGetClientInfo(oClientInfo);
                if(oClient.IsNull())
                    return gbDeleteMail(oClientInfo, lFolderID, lMailID, oParams);

                object[] args = { oClient, lFolderID, lMailID, oParams };
                ThreadPool.QueueUserWorkItem(_DeleteMail, args);
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(ex.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Background wrapper for gbDeleteMails, with the same fallback rule as gbStartDeleteMail.
        /// </summary>
        public bool gbStartDeleteMails(ClientInfo oClientInfo, int lFolderID, string sMailIDs, DynamicObject oParams)
        {
            try
            {
                if(oClientInfo.IsNull()) return false;
                ClientInfo oClient = mGetClientInfo(oClientInfo);
                if(oClient.IsNull())
                    return gbDeleteMails(oClientInfo, lFolderID, sMailIDs, oParams);

                object[] args = { oClient, lFolderID, sMailIDs, oParams };
                ThreadPool.QueueUserWorkItem(_DeleteMails, args);
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(ex.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Background wrapper for gbMoveMail. Unlike the delete starters, it ignores the
        /// synchronous fallback's result and returns true.
        /// </summary>
        public bool gbStartMoveMail(ClientInfo oClientInfo, int lSourceFolderID, int lDestinationFolderID, int lMailID, DynamicObject oParams)
        {
            try
            {
                if(oClientInfo.IsNull()) return false;
                ClientInfo oClient = mGetClientInfo(oClientInfo);
                if(oClient.IsNull())
                    gbMoveMail(oClientInfo, lSourceFolderID, lDestinationFolderID, lMailID, oParams);
                else
                {
                    object[] args = { oClient, lSourceFolderID, lDestinationFolderID, lMailID, oParams };
                    ThreadPool.QueueUserWorkItem(_MoveMail, args);
                }
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(ex.Message);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Background wrapper for gbMoveMails, following the same pattern as gbStartMoveMail,
        /// including the ignored fallback result.
        /// </summary>
        public bool gbStartMoveMails(ClientInfo oClientInfo, int lSourceFolderID, int lDestinationFolderID, string sMailIDs, DynamicObject oParams)
        {
            try
            {
                if(oClientInfo.IsNull()) return false;
                ClientInfo oClient = mGetClientInfo(oClientInfo);
                if(oClient.IsNull())
                    gbMoveMails(oClientInfo, lSourceFolderID, lDestinationFolderID, sMailIDs, oParams);
                else
                {
                    // Sets sAppPath on the rebuilt client again before it is queued.
                    oClient.sAppPath = oClientInfo.sAppPath;
                    object[] args = { oClient, lSourceFolderID, lDestinationFolderID, sMailIDs, oParams };
                    ThreadPool.QueueUserWorkItem(_MoveMails, args);
                }
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(ex.Message);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Background wrapper for gbUploadMail. The worker adds asynchronous = -1 to the arguments;
        /// the synchronous fallback does not.
        /// </summary>
        public bool gbStartUploadMail(ClientInfo oClientInfo, int lFolderID, int lMailID, DynamicObject oParams)
        {
            try
            {
                if(oClientInfo.IsNull()) return false;
                ClientInfo oClient = mGetClientInfo(oClientInfo);
                if(oClient.IsNull())
                    return gbUploadMail(oClientInfo, lFolderID, lMailID, oParams);

                object[] args = { oClient, lFolderID, lMailID, oParams };
                ThreadPool.QueueUserWorkItem(_UploadMail, args);
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(ex.Message);
                return false;
            }

            return true;
        }

        /// <summary>
        /// '@ lFolderID: MailFolderID des Folders, in den gespeichert werden soll
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lFolderID"></param>
        /// <param name="sMailIDs"></param>
        /// <param name="oParams"></param>
        /// <returns></returns>
        public bool gbUploadMails(ClientInfo oClientInfo, int lFolderID, string sMailIDs, DynamicObject oParams)
        {
            // Uploads each ';'-separated id with bUploadMessage after one login and folder
            // selection. Per-mail results are ignored, so true means only that the connection step
            // succeeded. An empty id list or folder id 0 returns false without connecting.
            if(string.IsNullOrEmpty(sMailIDs) || lFolderID == 0) return false;
            ImapHandler MailClient = null;

            try
            {
                DynamicObject oFolder = FolderFunctionsImap.goLoadFolderProperties(oClientInfo, lFolderID);
                MailClient = new ImapHandler(oClientInfo);
                if(MailClient.bTryLoginSelectFolder(oFolder, 3))
                {
                    //'Mehrere IDs, mit ';' getrennt
                    string[] MailMessageIDs = sMailIDs.Split(Convert.ToChar(";"));
                    foreach(string MailMessageID in MailMessageIDs)
                        MailClient.bUploadMessage(oFolder, DataTypeFunctions.glCInt(MailMessageID), oParams);

                    return true;
                }
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(ex.Message);
            }
            finally
            {
                if(!MailClient.IsNull())
                    MailClient.gbLogout(true);
            }

            return false;
        }

        /// <summary>
        /// Reloads a stored mail from its server folder, taking the EMail object from oParams' Mail
        /// entry. Only encrypted mails with a non-zero folder id whose folder type name starts with
        /// "mfIMAP" qualify; any other mail returns false without connecting.
        /// </summary>
        public bool gbReloadMail(ClientInfo oClientInfo, DynamicObject oParams)
        {
            ImapHandler MailClient = null;
            try
            {
                EMail oMail = (EMail)oParams.get_oProp("Mail", null);
                bool bProvidesReload = oMail.lFolderID != 0 && oMail.bIsEncrypted
                                        && FolderFunctions.gsGetFolderTypeName(oClientInfo, oMail.lFolderID).StartsWith("mfIMAP");
                
                if(!bProvidesReload)
                    return false;

                DynamicObject oFolder = FolderFunctionsImap.goLoadFolderProperties(oClientInfo, oMail.lFolderID);
                MailClient = new ImapHandler(oClientInfo);
                if(MailClient.bTryLoginSelectFolder(oFolder, 3))
                {
                    // Without a MailCertificate entry, the default pair (0, null) is passed to the
                    // handler.
                    KeyValuePair<int, string> oSelectedCertificate = default(KeyValuePair<int, string>);
                    if(oParams.bPropExists("MailCertificate"))
                        oSelectedCertificate = (KeyValuePair<int, string>)oParams.get_oProp("MailCertificate", null);

                    return MailClient.gbReloadMail(oMail, oSelectedCertificate);
                }
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(ex.Message);
            }
            finally
            {
                if(!MailClient.IsNull())
                    MailClient.gbLogout(true);
            }

            return false;
        }
    }
}
