/*
 * Provides the EWS implementation of the mail-folder interfaces: folder sync and structure
 * refresh, folder create, rename and delete, and mail upload, delete, move, copy, reload and send.
 * Each operation loads the folder's stored properties from the database, opens its own EwsHandler
 * session with them, does the work and logs the handler out in a finally block. Many operations
 * come in pairs. A public "Start" or async entry point looks up a separate ClientInfo, packs its
 * arguments into an object array and queues a private worker on the ThreadPool; the worker unpacks
 * the array by position and calls the synchronous method. Sync and structure refresh share a lock
 * kept as folder properties on the main folder. It is set before work is queued, cleared in the
 * worker's finally, and treated as stale after a configured number of minutes. Failures go to the
 * system event log and to ClientInfo.oErrors, so most callers only get a boolean back.
 */
using dorrador.BusinessTasks.Base.MailTools;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Email;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Rebex.Mail;
using Rebex.Net;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;
using System.Threading;

namespace dorrador.BusinessTasks.Base.MailProvider.Ews
{
    /// <summary>
    /// The class has no fields, so calls do not share in-memory state. The only state that carries
    /// from one call to another is the lock kept in the database as mail-folder properties.
    /// </summary>
    public class EwsClient : IMailFolder, IMailFolderImap, IMailFolderEws
    {
        /// <summary>
        /// Nothing is initialised here. ThreadPool callbacks bound to this instance read everything
        /// they need from their argument array.
        /// </summary>
        public EwsClient()
        {
        }

        /// <summary>Fetching an Exchange folder's mails (MailTools.gbGetMails) is its sync.</summary>
        public bool gbGetMail(ClientInfo oClientInfo, DynamicObject oFolderInfo, bool bDelete, bool bDeleteExistingMails)
        {
            // The folder id is read from the "FolderID" property with default 0. This path goes
            // through the four-argument overload, so bTimerService is false.
            return gbSyncFolderMails(oClientInfo, oFolderInfo.get_lProp("FolderID", 0), bDelete, bDeleteExistingMails);
        }

        /// <summary>
        /// Keeps existing mails (bDeleteExistingMails false) and is not a timer-service run.
        /// </summary>
        public bool gbSyncFolderMails(ClientInfo oClientInfo, int lFolderID, bool bDelete)
        {
            return gbSyncFolderMails(oClientInfo, lFolderID, bDelete, false);
        }

        /// <summary>
        /// Forwards with bTimerService false. Only the five-argument overload marks a sync as a
        /// timer-service run.
        /// </summary>
        public bool gbSyncFolderMails(ClientInfo oClientInfo, int lFolderID, bool bDelete, bool bDeleteExistingMails)
        {
            return gbSyncFolderMails(oClientInfo, lFolderID, bDelete, bDeleteExistingMails, false);
        }

        /// <summary>
        /// Looks up a ClientInfo through ClientLogin.goGetClientInfo using the caller's client id
        /// and app name. It then copies the caller's sAppPath and sDocPath onto it. It returns null
        /// when the caller passes null or the lookup finds nothing. Callers handle null in two
        /// ways: the upload, delete, move and copy starters fall back to running synchronously with
        /// the caller's object, while the sync and refresh starters silently do nothing.
        /// </summary>
        private ClientInfo mGetClientInfo(ClientInfo oClientInfo)
        {
            ClientInfo clientInfo = null;
            if (oClientInfo != null)
            {
                clientInfo = ClientLogin.goGetClientInfo(oClientInfo.sClientID, oClientInfo.sAppName);
                if (clientInfo != null)
                {
                    clientInfo.sAppPath = oClientInfo.sAppPath;
                    clientInfo.sDocPath = oClientInfo.sDocPath;
                }
            }
            return clientInfo;
        }

        /// <summary>
        /// Starts a background sync and returns at once. True means "nothing went wrong while
        /// queueing", not "mails were synced". It also returns true when no work is started: no
        /// looked-up ClientInfo, the main folder is locked, or no main folder was found. The lock
        /// on the main folder is taken here and released by mSyncFolderMails in its finally block.
        /// If queueing fails, this method releases the lock itself.
        /// </summary>
        public bool gbSyncFolderMails(ClientInfo oClientInfo, int lFolderID, bool bDelete, bool bDeleteExistingMails, bool bTimerService)
        {
            int mainFolderId = 0;
            try
            {
                ClientInfo info = this.mGetClientInfo(oClientInfo);
                if (info == null)
                {
                    return true;
                }
                // Besides answering whether a sync is running, this call writes the main folder id
                // into mainFolderId through the ref parameter. It also clears a lock that is older
                // than the configured time.
                if (this.mbMainFolderIsLocked(oClientInfo, lFolderID, ref mainFolderId))
                {
                    return true;
                }
                // A main folder id of 0 means no main folder was resolved for lFolderID, so there
                // is nothing to lock or sync.
                if (mainFolderId == 0)
                {
                    return true;
                }
                // The lock is set before the work item is queued. A second call that arrives
                // before the worker starts therefore already sees SyncFolderInProgress and returns
                // without queueing a duplicate.
                this.mLockFolder(oClientInfo, mainFolderId);
                DynamicObject oSyncParams = new DynamicObject();
                // The timer-service flag travels inside a DynamicObject. The worker reads it back
                // and also passes the same object to EwsHandler.mbSyncFolderMails.
                oSyncParams.set_Prop("TimerService", bTimerService);
                // Order matters: mSyncFolderMails reads index 0 as the ClientInfo, 1 as the folder
                // id and 2 as the sync parameters. The looked-up ClientInfo is passed, not the
                // caller's.
                object[] oArgs = new object[] { info, lFolderID, oSyncParams };
                ThreadPool.QueueUserWorkItem(new WaitCallback(this.mSyncFolderMails), oArgs);
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
                // The worker will not run, so its finally block will not unlock. The main folder
                // is unlocked here instead.
                this.mUnlockFolder(oClientInfo, mainFolderId);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Worker for a queued sync. It decides which folders to sync, logs in once with the
        /// requested folder's properties and hands the whole list to the handler. It always logs
        /// out and releases the main-folder lock when it finishes. The unlock resolves the main
        /// folder again from lFolderID rather than receiving the id that was locked.
        /// </summary>
        private void mSyncFolderMails(object args)
        {
            EwsHandler handler = null;
            ClientInfo oClientInfo = null;
            int lFolderID = 0;
            try
            {
                Array oArgs = (Array)args;
                oClientInfo = (ClientInfo)oArgs.GetValue(0);
                lFolderID = (int)oArgs.GetValue(1);
                DynamicObject oParams = (DynamicObject)oArgs.GetValue(2);
                // These properties serve two purposes: they are the first sync target and the
                // login data for the handler.
                DynamicObject oFolderProperties = EwsDBFunctions.goLoadFolderProperties(oClientInfo, lFolderID);
                // The folder's own SynchronEntireMailbox flag is read first. For user-started runs
                // only, the main folder's flag can switch it on as well.
                bool bEntireMailbox = oFolderProperties.get_bProp("SynchronEntireMailbox", false);
                bool bTimerService = (oParams != null) && oParams.get_bProp("TimerService", false);
                // Example: a user syncs subfolder 42 whose main folder is 10. 42's own flag is
                // false, but 10 has SynchronEntireMailbox set, so bEntireMailbox becomes true.
                // Timer-service runs skip this lookup and use only the requested folder's flag.
                if (!bEntireMailbox && !bTimerService)
                {
                    int lMainFolderID = EwsDBFunctions.glGetMainFolder(oClientInfo, lFolderID);
                    if (lMainFolderID != lFolderID)
                    {
                        bEntireMailbox = FolderFunctions.gbGetMailFolderProperty(oClientInfo, lMainFolderID, "SynchronEntireMailbox");
                    }
                }
                ArrayList colFolders = new ArrayList();
                if (bEntireMailbox)
                {
                    // In entire-mailbox mode, a timer-service run includes the requested folder
                    // only if its Synchronize column in tdMailFolders is true. A user-started run
                    // always includes it.
                    if (!bTimerService || DataMethods.gbGetDBValue(oClientInfo, "Synchronize", "tdMailFolders", "MailFolderID=" + lFolderID.ToString(), false, wfEnumDataSources.wfDataSourceData))
                    {
                        colFolders.Add(oFolderProperties);
                    }
                    // Subfolders are collected for lFolderID, the requested folder, even when the
                    // entire-mailbox flag came from its main folder.
                    Recordset rsSubFolders = FolderFunctions.grsGetSubFolders(oClientInfo, lFolderID);
                    if (rsSubFolders != null)
                    {
                        while (!rsSubFolders.EOF)
                        {
                            // Only subfolders whose Synchronize field equals -1 are added. Each
                            // one loads its own property set.
                            if (rsSubFolders.get_Item("Synchronize").lValue == -1)
                            {
                                colFolders.Add(EwsDBFunctions.goLoadFolderProperties(oClientInfo, rsSubFolders.get_Fields("MailFolderID").lValue));
                            }
                            rsSubFolders.MoveNext();
                        }
                    }
                }
                else
                {
                    // Without entire-mailbox mode, only the requested folder is synced, regardless
                    // of its Synchronize column.
                    colFolders.Add(oFolderProperties);
                }
                // An empty list means no login and no server contact. This can happen in a
                // timer-service run when the requested folder is not marked for sync and no
                // subfolder is marked either.
                if (colFolders.Count > 0)
                {
                    handler = new EwsHandler(oClientInfo);
                    // The login always uses the requested folder's properties, even when the list
                    // holds subfolders.
                    if (handler.gbLogin(oFolderProperties))
                    {
                        handler.mbSyncFolderMails(colFolders, oParams);
                    }
                    else if (bTimerService)
                    {
                        // A failed login in a timer-service run writes Reason = 1 under
                        // "TimerService"/"CancelThread" in the session cache. A user-started run
                        // just ends.
                        oClientInfo.oSessionCache.gbSetValue("TimerService", "CancelThread", "Reason", 1);
                    }
                }
            }
            catch (Exception exception)
            {
                // The folder id is logged together with the short message, then the full exception
                // is logged. The error is also added to oErrors of the looked-up ClientInfo, not
                // the caller's.
                oClientInfo.LogSysEvent("Error SyncFolder: " + lFolderID.ToString() + " " + exception.Message, wfEnumEventLogEntryTypes.Error);
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
            }
            finally
            {
                handler?.gbLogout(true);
                // The main-folder lock taken by gbSyncFolderMails is released here whether the
                // sync succeeded, failed or found nothing to do.
                this.mUnlockMainFolder(oClientInfo, lFolderID);
            }
        }

        /// <summary>
        /// Refreshes the folder tree synchronously while holding the main-folder lock. Unlike
        /// gbStartRefreshFolderStructure, it reports a held lock or a missing main folder as an
        /// error with a translated message and returns false. The result is the handler's refresh
        /// result, but only when login succeeds. A failed login or an exception in the inner try
        /// falls through to the final false.
        /// </summary>
        public bool gbRefreshFolderStructure(ClientInfo oClientInfo, int lFolderID, DynamicObject oParams)
        {
            int mainFolderId = 0;
            try
            {
                if (this.mbMainFolderIsLocked(oClientInfo, lFolderID, ref mainFolderId))
                {
                    // The translated message tells the user a refresh has already been started and
                    // to try again later.
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Der Aktualisierungsvorgang wurde bereits angestoßen. Bitte versuchen Sie es später noch einmal."));
                    return false;
                }
                if (mainFolderId == 0)
                {
                    // The translated message says the folder is not currently in the tree
                    // structure.
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Dieser Ordner befindet sich aktuell nicht in der Baumstruktur."));
                    return false;
                }
                this.mLockFolder(oClientInfo, mainFolderId);
                EwsHandler handler = null;
                try
                {
                    DynamicObject oFolderProperties = EwsDBFunctions.goLoadFolderProperties(oClientInfo, lFolderID);
                    handler = new EwsHandler(oClientInfo);
                    if (handler.gbLogin(oFolderProperties))
                    {
                        // Returning from inside the try still runs the inner finally, so logout
                        // and unlock happen before the value reaches the caller.
                        return handler.mbRefreshFolderStructure(oFolderProperties);
                    }
                }
                catch (Exception exception)
                {
                    oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                    oClientInfo.oErrors.bAdd(exception.Message);
                }
                finally
                {
                    handler?.gbLogout(true);
                    // This unlocks the id computed by mbMainFolderIsLocked, which is the same
                    // folder that was locked above.
                    this.mUnlockFolder(oClientInfo, mainFolderId);
                }
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
                // Reached for exceptions outside the inner try, for example from the lock check or
                // mLockFolder. The unlock is attempted here because the inner finally may not have
                // run.
                this.mUnlockFolder(oClientInfo, mainFolderId);
                return false;
            }
            return false;
        }

        /// <summary>
        /// Background version of gbRefreshFolderStructure. Locking and silent returns work as in
        /// gbSyncFolderMails: true is returned when no looked-up ClientInfo exists, the folder is
        /// locked, or no main folder is found. The worker releases the lock.
        /// </summary>
        public bool gbStartRefreshFolderStructure(ClientInfo oClientInfo, int lFolderID, DynamicObject oParams)
        {
            int mainFolderId = 0;
            try
            {
                ClientInfo info = this.mGetClientInfo(oClientInfo);
                if (info == null)
                {
                    return true;
                }
                if (this.mbMainFolderIsLocked(oClientInfo, lFolderID, ref mainFolderId))
                {
                    return true;
                }
                if (mainFolderId == 0)
                {
                    return true;
                }
                this.mLockFolder(oClientInfo, mainFolderId);
                // mainFolderId is stored at index 2, but mRefreshFolderStructure reads only
                // indexes 0 and 1. It finds the main folder again when unlocking.
                object[] oArgs = new object[] { info, lFolderID, mainFolderId };
                ThreadPool.QueueUserWorkItem(new WaitCallback(this.mRefreshFolderStructure), oArgs);
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
                this.mUnlockFolder(oClientInfo, mainFolderId);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Worker for the queued refresh. It logs in with the folder's properties and refreshes the
        /// structure. The handler's boolean result is discarded, because the only place to report
        /// problems from the pool thread is oErrors and the event log.
        /// </summary>
        private void mRefreshFolderStructure(object args)
        {
            EwsHandler handler = null;
            ClientInfo oClientInfo = null;
            int lFolderID = 0;
            try
            {
                Array oArgs = (Array)args;
                oClientInfo = (ClientInfo)oArgs.GetValue(0);
                lFolderID = (int)oArgs.GetValue(1);
                DynamicObject oFolder = EwsDBFunctions.goLoadFolderProperties(oClientInfo, lFolderID);
                handler = new EwsHandler(oClientInfo);
                if (handler.gbLogin(oFolder))
                {
                    handler.mbRefreshFolderStructure(oFolder);
                }
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
            }
            finally
            {
                handler?.gbLogout(true);
                this.mUnlockMainFolder(oClientInfo, lFolderID);
            }
        }

        /// <summary>
        /// Creates a folder on the server under the name in oParams "MailFolderName" (default
        /// empty). On any exception it logs the error and raises the "EntityDelete" after-event for
        /// "IncomeFolders" with the id of the folder being inserted. If that event reports failure,
        /// its message is added to oErrors too.
        /// </summary>
        public bool gbInsertFolder(ClientInfo oClientInfo, int lBaseFolderID, int lInsertFolderID, int lInsertMode, DynamicObject oParams)
        {
            try
            {
                return this.mbInsertFolder(oClientInfo, lBaseFolderID, lInsertFolderID, lInsertMode, oParams.get_sProp("MailFolderName", ""));
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
                string sErrMessage = null;
                if (!SysEvents.gbRaiseAfterEvent(oClientInfo, "EntityDelete", "IncomeFolders", lInsertFolderID.ToString(), ref sErrMessage))
                {
                    oClientInfo.oErrors.bAdd(sErrMessage);
                }
                return false;
            }
        }

        /// <summary>
        /// Works out the server-side parent for the new folder, then asks the handler to create it.
        /// The login uses the base folder's properties. The method has no catch block, so
        /// exceptions reach gbInsertFolder, which raises the delete event.
        /// </summary>
        private bool mbInsertFolder(ClientInfo oClientInfo, int lBaseFolderID, int lInsertFolderID, int lInsertMode, string sInsertFolderName)
        {
            EwsHandler handler = null;
            try
            {
                DynamicObject oFolder = EwsDBFunctions.goLoadFolderProperties(oClientInfo, lBaseFolderID);
                handler = new EwsHandler(oClientInfo);
                if (handler.gbLogin(oFolder))
                {
                    int lParentID = 0;
                    // Insert mode 3 creates the new folder as a child of the base folder.
                    if (lInsertMode == 3)
                    {
                        lParentID = lBaseFolderID;
                    }
                    else
                    {
                        // Every other mode places the new folder next to the base folder. This is
                        // refused when the base folder's MailFolderType is exactly "mfEWS"; types
                        // that only start with "mfEWS" pass. The message says folders may only be
                        // added as subfolders of an EWS main mailbox.
                        string sType = DataMethods.gsGetDBValue(oClientInfo, "MailFolderType", "tdMailFolders", "MailFolderID=" + lBaseFolderID.ToString(), "", wfEnumDataSources.wfDataSourceData);
                        if (string.Equals(sType, "mfEWS"))
                        {
                            oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Ordner sollten nur als Unterordner einem Ews-Hauptpostfach zugewiesen werden dürfen"), "", wfEnumErrorTypes.wfErrorTypeError, 0);
                            return false;
                        }
                        // Example: mode 1 beside subfolder 42 uses the id that mlGetParentFolderId
                        // returns for 42 as the parent.
                        lParentID = EwsDBFunctions.mlGetParentFolderId(oClientInfo, lBaseFolderID);
                    }
                    return handler.gbCreateFolder(lParentID, lInsertFolderID, sInsertFolderName);
                }
            }
            finally
            {
                handler?.gbLogout(true);
            }
            return false;
        }

        /// <summary>
        /// Any exception is logged in full, but the user sees only a generic translated "folder
        /// cannot be deleted" message.
        /// </summary>
        public bool gbDeleteFolder(ClientInfo oClientInfo, int lFolderID, DynamicObject oParams)
        {
            try
            {
                return this.mbDeleteFolder(oClientInfo, lFolderID);
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Der Ordner kann nicht gelöscht werden"));
                return false;
            }
        }

        /// <summary>
        /// Checks run in this order. First, locally: the folder must not be an outgoing account's
        /// sent folder. Then, on the server: it must have no items and no subfolders. Only after
        /// that is the folder deleted on the server. This method changes no local database rows. A
        /// failed login returns false without adding a message of its own.
        /// </summary>
        private bool mbDeleteFolder(ClientInfo oClientInfo, int lFolderID)
        {
            EwsHandler handler = null;
            try
            {
                DynamicObject oFolder = EwsDBFunctions.goLoadFolderProperties(oClientInfo, lFolderID);
                string sEwsFolderId = oFolder.get_sProp("EwsFolderId", "");
                // A folder is blocked when some tdMailFolderProperties row has PropertyName
                // IMAPOutgoingMailFolderID with PropertyValue equal to this folder id, and the
                // folder owning that row still exists in tdMailFolders.
                int lOutgoingFolderID = DataMethods.glGetDBValue(oClientInfo, "MailFolderID", "tdMailFolderProperties", "PropertyName='IMAPOutgoingMailFolderID' AND PropertyValue=" + lFolderID.gs2Sql(), 0, wfEnumDataSources.wfDataSourceData);
                if (((lOutgoingFolderID > 0) && DataMethods.gbDBExists(oClientInfo, "MailFolderID", "tdMailFolders", "MailFolderID=" + lOutgoingFolderID.ToString(), wfEnumDataSources.wfDataSourceData)))
                {
                    // oFolder is replaced by the outgoing folder only to fill the message, which
                    // names that folder and its e-mail address. The method returns right after.
                    oFolder = EwsDBFunctions.goLoadFolderProperties(oClientInfo, lOutgoingFolderID);
                    oClientInfo.oErrors.bAdd(string.Format(Dictionary.gsTranslate(oClientInfo, "Der Ordner '{0}' ist beim Postausgang '{1}' als Gesendet-Postfach hinterlegt und kann deshalb nicht enfernt werden."), oFolder.get_sProp("MailFolderName", ""), oFolder.get_sProp("EMail", "")));
                    return false;
                }
                handler = new EwsHandler(oClientInfo);
                if (handler.gbLogin(oFolder))
                {
                    Rebex.Net.EwsFolderInfo folderInfo = handler.GetFolderInfo(sEwsFolderId);
                    // ItemsTotal is taken from the server's folder info, so messages not yet
                    // synced locally also block the deletion. The message shows the EWS folder id,
                    // not the display name.
                    if (folderInfo.ItemsTotal > 0)
                    {
                        oClientInfo.oErrors.bAdd(string.Format(Dictionary.gsTranslate(oClientInfo, "Der Ordner '{0}' enthält noch E-Mails und kann deshalb nicht enfernt werden."), sEwsFolderId));
                        return false;
                    }
                    if (handler.gbHasSubFolders(sEwsFolderId))
                    {
                        oClientInfo.oErrors.bAdd(string.Format(Dictionary.gsTranslate(oClientInfo, "Der Ordner '{0}' enthält noch Unterordner und kann deshalb nicht enfernt werden."), sEwsFolderId));
                        return false;
                    }
                    // Reached only after both server checks pass. A folder that fails either check
                    // is left untouched.
                    handler.DeleteFolder(sEwsFolderId);
                }
                else
                {
                    return false;
                }
            }
            finally
            {
                handler?.gbLogout(true);
            }
            return true;
        }

        public bool gbRenameFolder(ClientInfo oClientInfo, int lFolderID, string sNewFolderName, DynamicObject oParams)
        {
            try
            {
                return this.mbRenameFolder(oClientInfo, lFolderID, sNewFolderName);
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Der Ordner kann nicht umbenannt werden"));
                return false;
            }
        }

        /// <summary>
        /// Because exceptions are turned into false, a false result can mean either "absent" or
        /// "check failed". Only oErrors tells the two apart.
        /// </summary>
        public bool gbFolderExists(ClientInfo oClientInfo, int lBaseFolderID, string sFolderName)
        {
            try
            {
                return this.mbFolderExists(oClientInfo, lBaseFolderID, sFolderName);
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
                return false;
            }
        }

        /// <summary>
        /// An empty or null name returns false before any login. Otherwise the base folder's
        /// properties are used to log in and the name is checked on the server.
        /// </summary>
        private bool mbFolderExists(ClientInfo oClientInfo, int lBaseFolderID, string sFolderName)
        {
            if (string.IsNullOrEmpty(sFolderName))
            {
                return false;
            }
            EwsHandler handler = null;
            try
            {
                DynamicObject oFolder = EwsDBFunctions.goLoadFolderProperties(oClientInfo, lBaseFolderID);
                handler = new EwsHandler(oClientInfo);
                if (handler.gbLogin(oFolder))
                {
                    return handler.bFolderExists(sFolderName);
                }
            }
            finally
            {
                handler?.gbLogout(true);
            }
            return false;
        }

        /// <summary>
        /// Returns the handler's list of subfolder names for sFolderName. It returns null when
        /// login fails or an exception is caught, so callers must check for null. The IMAP
        /// interface method goGetImapSubFolders also leads here.
        /// </summary>
        public List<string> goGetEwsSubFolders(ClientInfo oClientInfo, int lBaseFolderID, string sFolderName)
        {
            EwsHandler handler = null;
            try
            {
                DynamicObject oFolder = EwsDBFunctions.goLoadFolderProperties(oClientInfo, lBaseFolderID);
                handler = new EwsHandler(oClientInfo);
                if (handler.gbLogin(oFolder))
                {
                    return handler.GetEwsSubFolders(sFolderName);
                }
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
            }
            finally
            {
                handler?.gbLogout(true);
            }
            return null;
        }

        /// <summary>
        /// Queues subscribe and unsubscribe work and returns true as soon as it is queued. Each
        /// dictionary key is a folder name and its value selects subscribe (true) or unsubscribe
        /// (false). Unlike the instance start methods, this passes the caller's own ClientInfo to
        /// the worker rather than a looked-up one.
        /// </summary>
        public static bool gbManageFolders(ClientInfo oClientInfo, int lFolderID, Dictionary<string, bool> oFolders)
        {
            try
            {
                object[] oArgs = new object[] { oClientInfo, lFolderID, oFolders };
                ThreadPool.QueueUserWorkItem(new WaitCallback(EwsClient.mManageFolders), oArgs);
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Applies each entry of the dictionary in one session. Names the server does not report
        /// through bFolderExists are skipped without a message. An exception on a single folder is
        /// written only to the event log, and the loop goes on with the next name.
        /// </summary>
        private static void mManageFolders(object args)
        {
            EwsHandler handler = null;
            Array oArgs = (Array)args;
            ClientInfo oClientInfo = (ClientInfo)oArgs.GetValue(0);
            int lFolderID = (int)oArgs.GetValue(1);
            Dictionary<string, bool> oFolders = (Dictionary<string, bool>)oArgs.GetValue(2);
            try
            {
                DynamicObject oFolder = EwsDBFunctions.goLoadFolderProperties(oClientInfo, lFolderID);
                handler = new EwsHandler(oClientInfo);
                if (handler.gbLogin(oFolder))
                {
                    foreach (string sFolderName in oFolders.Keys)
                    {
                        if (handler.bFolderExists(sFolderName))
                        {
                            try
                            {
                                if (oFolders[sFolderName])
                                {
                                    handler.Subscribe(sFolderName);
                                }
                                else
                                {
                                    handler.Unsubscribe(sFolderName);
                                }
                            }
                            catch (Exception exception)
                            {
                                // Per-folder failures do not reach oErrors, so one bad folder
                                // neither stops the batch nor shows up as a user error.
                                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                            }
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
            }
            finally
            {
                handler?.gbLogout(true);
            }
        }

        /// <summary>
        /// Never returns null. On login failure or exception the result is an empty dictionary, so
        /// an empty result alone cannot show whether the server was reached.
        /// </summary>
        public static Dictionary<string, EwsFolderInfoProperties> goGetEwsFolderInfos(ClientInfo oClientInfo, int lBaseFolderID)
        {
            EwsHandler handler = null;
            Dictionary<string, EwsFolderInfoProperties> oFolderInfos = null;
            try
            {
                DynamicObject oFolder = EwsDBFunctions.goLoadFolderProperties(oClientInfo, lBaseFolderID);
                handler = new EwsHandler(oClientInfo);
                if (handler.gbLogin(oFolder))
                {
                    oFolderInfos = handler.GetFolderPropertiesList();
                }
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
            }
            finally
            {
                handler?.gbLogout(true);
            }
            if (oFolderInfos == null)
            {
                return new Dictionary<string, EwsFolderInfoProperties>();
            }
            return oFolderInfos;
        }

        /// <summary>
        /// Renames a folder on the server and then in tdMailFolders. It is refused if the parent
        /// EWS folder already has a child with the new name, or if the folder has subfolders. The
        /// server rename comes first, so an exception there leaves the local name unchanged.
        /// </summary>
        private bool mbRenameFolder(ClientInfo oClientInfo, int lFolderID, string sNewFolderName)
        {
            EwsHandler handler = null;
            try
            {
                DynamicObject oFolder = EwsDBFunctions.goLoadFolderProperties(oClientInfo, lFolderID);
                handler = new EwsHandler(oClientInfo);
                if (handler.gbLogin(oFolder))
                {
                    string sParentFolderId = EwsDBFunctions.msGetEwsParentFolderId(oClientInfo, lFolderID);
                    // The clash check uses the parent's EWS id from msGetEwsParentFolderId, so
                    // names are compared only among siblings, not across the mailbox.
                    if (handler.bFolderExists(sParentFolderId, sNewFolderName))
                    {
                        oClientInfo.oErrors.bAdd(string.Format(Dictionary.gsTranslate(oClientInfo, "Ordner '{0}' ist bereits vorhanden"), sNewFolderName));
                        return false;
                    }
                    string sEwsFolderId = oFolder.get_sProp("EwsFolderId", "");
                    if (handler.gbHasSubFolders(sEwsFolderId))
                    {
                        oClientInfo.oErrors.bAdd(string.Format(Dictionary.gsTranslate(oClientInfo, "Der Ordner '{0}' enthält noch Unterordner"), oFolder.get_sProp("MailFolderName", "")));
                        return false;
                    }
                    handler.RenameFolder(sEwsFolderId, sNewFolderName);
                    // MailFolderName and MailFolderDesc both get the new name through one named
                    // query parameter. The update's row count is not checked before returning
                    // true.
                    DataMethods2.glDBUpdatePQ(oClientInfo, "tdMailFolders", "MailFolderName=@Name,MailFolderDesc=@Name", "MailFolderID=" + lFolderID.ToString(), new QueryParams("Name", sNewFolderName));

                }
                else
                {
                    return false;
                }
            }
            finally
            {
                handler?.gbLogout(true);
            }
            return true;
        }

        /// <summary>
        /// Argument-array form of mbInsertFolder. Index 0 is the ClientInfo, 1 the base folder id,
        /// 2 the insert folder id, 3 the insert mode and 4 a DynamicObject supplying
        /// "MailFolderName".
        /// </summary>
        private bool mbInsertFolder(object args)
        {
            Array oArgs = (Array)args;
            ClientInfo oClientInfo = (ClientInfo)oArgs.GetValue(0);
            int lBaseFolderID = (int)oArgs.GetValue(1);
            int lInsertFolderID = (int)oArgs.GetValue(2);
            int lInsertMode = (int)oArgs.GetValue(3);
            DynamicObject oParams = (DynamicObject)oArgs.GetValue(4);
            return this.mbInsertFolder(oClientInfo, lBaseFolderID, lInsertFolderID, lInsertMode, oParams.get_sProp("MailFolderName", ""));
        }

        /// <summary>
        /// Deletes mails given as semicolon-separated local mail ids, first on the server and then
        /// completely from the local database. It returns false only for folder 0 or when no ids
        /// are available. Once ids exist, the result is true even if login fails or an exception is
        /// caught; those outcomes appear only in oErrors and the event log.
        /// </summary>
        public bool gbDeleteMails(ClientInfo oClientInfo, int lFolderID, string sMailIDs, DynamicObject oParams)
        {
            if (lFolderID == 0)
            {
                return false;
            }
            EwsHandler handler = null;
            try
            {
                // The folder's full list of mail ids is fetched only when no ids were passed and
                // AllFolderMails is set. Explicit ids take precedence.
                if (string.IsNullOrEmpty(sMailIDs) && (oParams != null) && oParams.get_bProp("AllFolderMails", false))
                {
                    sMailIDs = FolderFunctions.gsGetFolderMailIDs(oClientInfo, lFolderID);
                }
                if (string.IsNullOrEmpty(sMailIDs))
                {
                    return false;
                }
                DynamicObject oFolder = EwsDBFunctions.goLoadFolderProperties(oClientInfo, lFolderID);
                handler = new EwsHandler(oClientInfo);
                if (handler.bTryLoginSelectFolder(oFolder, 3))
                {
                    string sOwner = DBFunctions.gsGetMailFolderOwner(oClientInfo, lFolderID);
                    // When the folder carries the EwsDeletedFolder flag, messages are deleted
                    // permanently. From any other folder, bDeleteMessage receives false.
                    bool bDeletePermanently = oFolder.get_bProp("EwsDeletedFolder", false);
                    // Example: "12;abc;15" is split into three pieces. Only pieces that glCInt
                    // turns into a value above 0 are processed, so 12 and 15 are deleted if "abc"
                    // converts to 0.
                    foreach (string sMailID in sMailIDs.Split(new char[] { Convert.ToChar(";") }))
                    {
                        int lMailID = DataTypeFunctions.glCInt(sMailID);
                        if (lMailID > 0)
                        {
                            string sMessageUid = DBFunctions.gsGetMailMessageProviderID(oClientInfo, lMailID);
                            handler.bDeleteMessage(sMessageUid, bDeletePermanently);
                            // The local record is removed whatever bDeleteMessage returned, so the
                            // local and server state can differ after a failed server delete.
                            DBFunctions.gbDeleteMailComplete(oClientInfo, lMailID, sOwner);
                        }
                    }
                    // After non-permanent deletes, the folder from glGetDeletedFolderId is synced
                    // right away, but only when the root folder's SyncFolderInProgress property is
                    // not set. This immediate sync takes no lock of its own.
                    if (!bDeletePermanently && !FolderFunctions.gbGetMailFolderProperty(oClientInfo, handler.lEwsRootFolder, "SyncFolderInProgress"))
                    {
                        int lDeletedFolderID = FolderFunctionsEws.glGetDeletedFolderId(oClientInfo, handler.lEwsRootFolder);
                        if (lDeletedFolderID > 0)
                        {
                            ArrayList oSyncFolders = new ArrayList();
                            oSyncFolders.Add(EwsDBFunctions.goLoadFolderProperties(oClientInfo, lDeletedFolderID));
                            handler.mbSyncFolderMails(oSyncFolders, null);
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
            }
            finally
            {
                handler?.gbLogout(true);
            }
            return true;
        }

        /// <summary>
        /// Deletes one message on the server by provider id and touches no local rows. gbMoveMail
        /// uses it to remove the source copy after a successful upload. The EwsDeletedFolder flag
        /// decides whether the deletion is permanent.
        /// </summary>
        internal bool mbDeleteMail(ClientInfo oClientInfo, int lFolderID, string sMessageProviderID)
        {
            if (lFolderID == 0)
            {
                return false;
            }
            EwsHandler handler = null;
            try
            {
                DynamicObject oFolder = EwsDBFunctions.goLoadFolderProperties(oClientInfo, lFolderID);
                handler = new EwsHandler(oClientInfo);
                if (handler.bTryLoginSelectFolder(oFolder, 3))
                {
                    return handler.bDeleteMessage(sMessageProviderID, oFolder.get_bProp("EwsDeletedFolder", false));
                }
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
            }
            finally
            {
                handler?.gbLogout(true);
            }
            return false;
        }

        /// <summary>
        /// Deletes one message on the server, then optionally moves or deletes the local record.
        /// The result is only the server deletion's result. Local actions run even when the server
        /// delete returned false.
        /// </summary>
        public bool gbDeleteMail(ClientInfo oClientInfo, int lFolderID, int lMailID, DynamicObject oParams)
        {
            if (lFolderID == 0)
            {
                return false;
            }
            EwsHandler handler = null;
            try
            {
                DynamicObject oFolder = EwsDBFunctions.goLoadFolderProperties(oClientInfo, lFolderID);
                handler = new EwsHandler(oClientInfo);
                if (handler.bTryLoginSelectFolder(oFolder, 3))
                {
                    string sMessageUid = null;
                    // If the key "MailMessageProviderID" exists, its value is used even when
                    // empty. Only when the key is absent is the provider id read from the
                    // database.
                    if ((oParams != null) && oParams.bPropExists("MailMessageProviderID"))
                    {
                        sMessageUid = oParams.get_sProp("MailMessageProviderID", "");
                    }
                    else
                    {
                        sMessageUid = DBFunctions.gsGetMailMessageProviderID(oClientInfo, lMailID);
                    }
                    // Deletion is permanent when the folder has the EwsDeletedFolder flag, or the
                    // key DeleteComplete exists at all, or Permanent is true. Example:
                    // DeleteComplete = false still makes the server delete permanent, because only
                    // the key is checked here. The local block below then does nothing, because it
                    // checks DeleteComplete's value.
                    bool bDeletePermanently = oFolder.get_bProp("EwsDeletedFolder", false) || ((oParams != null) && (oParams.bPropExists("DeleteComplete") || oParams.get_bProp("Permanent", false)));
                    bool bDeleted = handler.bDeleteMessage(sMessageUid, bDeletePermanently);
                    if ((oParams != null) && (oParams.bPropExists("MoveToTrash") || oParams.bPropExists("DeleteComplete")))
                    {
                        string sOwner = DBFunctions.gsGetMailFolderOwner(oClientInfo, lFolderID);
                        // MoveToTrash takes precedence over DeleteComplete. The trash folder is
                        // the deleted folder of the mail folder's owner.
                        if (oParams.get_bProp("MoveToTrash", false))
                        {
                            DBFunctions.gbMoveToTrash(oClientInfo, lMailID, FolderFunctions.glGetDeletedFolder(oClientInfo, sOwner), sOwner);
                        }
                        else if (oParams.get_bProp("DeleteComplete", false))
                        {
                            DBFunctions.gbDeleteMailComplete(oClientInfo, lMailID, sOwner);
                        }
                    }
                    return bDeleted;
                }
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
            }
            finally
            {
                handler?.gbLogout(true);
            }
            return false;
        }

        /// <summary>
        /// Pool callback layout: 0 ClientInfo, 1 folder id, 2 mail id, 3 params. The boolean result
        /// is dropped.
        /// </summary>
        private void mDeleteMail(object args)
        {
            Array oArgs = (Array)args;
            ClientInfo oClientInfo = (ClientInfo)oArgs.GetValue(0);
            int lFolderID = (int)oArgs.GetValue(1);
            int lMailID = (int)oArgs.GetValue(2);
            DynamicObject oParams = (DynamicObject)oArgs.GetValue(3);
            this.gbDeleteMail(oClientInfo, lFolderID, lMailID, oParams);
        }

        /// <summary>
        /// Pool callback layout: 0 ClientInfo, 1 folder id, 2 semicolon-separated ids, 3 params.
        /// </summary>
        private void mDeleteMails(object args)
        {
            Array oArgs = (Array)args;
            ClientInfo oClientInfo = (ClientInfo)oArgs.GetValue(0);
            int lFolderID = (int)oArgs.GetValue(1);
            string sMailIDs = (string)oArgs.GetValue(2);
            DynamicObject oParams = (DynamicObject)oArgs.GetValue(3);
            this.gbDeleteMails(oClientInfo, lFolderID, sMailIDs, oParams);
        }

        /// <summary>
        /// Moves one mail by uploading it to the destination and then deleting the source message
        /// on the server. oParams is created if null and always gets "Move" and "SourceFolderID"
        /// set, so a caller's object comes back changed. If the upload fails, nothing is deleted
        /// and false is returned.
        /// </summary>
        public bool gbMoveMail(ClientInfo oClientInfo, int lSourceFolderID, int lDestinationFolderID, int lMailID, DynamicObject oParams)
        {
            if (oParams == null)
            {
                oParams = new DynamicObject();
            }
            oParams.set_Prop("Move", lDestinationFolderID);
            oParams.set_Prop("SourceFolderID", lSourceFolderID);
            string sMessageID = null;
            // The source provider id is captured before the upload, and only for a real move from
            // a folder whose type name starts with "mfEWS". For copies or other source types,
            // sMessageID stays null and nothing is deleted afterwards.
            if (!oParams.get_bProp("CopyMail", false))
            {
                if (FolderFunctions.gsGetFolderTypeName(oClientInfo, lSourceFolderID).StartsWith("mfEWS"))
                {
                    sMessageID = DBFunctions.gsGetMailMessageProviderID(oClientInfo, lMailID);
                }
            }
            if (this.gbUploadMail(oClientInfo, lDestinationFolderID, lMailID, oParams))
            {
                if (!string.IsNullOrEmpty(sMessageID))
                {
                    return this.mbDeleteMail(oClientInfo, lSourceFolderID, sMessageID);
                }
                return true;
            }
            return false;
        }

        /// <summary>
        /// Moves several mails in one session logged in with the source folder's properties. Both
        /// property sets and the split id array go to bMoveMessages. Source and destination being
        /// the same folder returns false before any work.
        /// </summary>
        public bool gbMoveMails(ClientInfo oClientInfo, int lSourceFolderID, int lDestinationFolderID, string sMailIDs, DynamicObject oParams)
        {
            if (lSourceFolderID == lDestinationFolderID)
            {
                return false;
            }
            EwsHandler handler = null;
            try
            {
                if (oParams == null)
                {
                    oParams = new DynamicObject();
                }
                if ((string.IsNullOrEmpty(sMailIDs) && oParams.get_bProp("AllFolderMails", false)))
                {
                    sMailIDs = FolderFunctions.gsGetFolderMailIDs(oClientInfo, lSourceFolderID);
                }
                DynamicObject sourceFolderProperites = EwsDBFunctions.goLoadFolderProperties(oClientInfo, lSourceFolderID);
                DynamicObject destinationFolderProperites = EwsDBFunctions.goLoadFolderProperties(oClientInfo, lDestinationFolderID);
                handler = new EwsHandler(oClientInfo);
                if (handler.bTryLogin(sourceFolderProperites, 3))
                {
                    string[] mailIds = sMailIDs.Split(new char[] { Convert.ToChar(";") });
                    return handler.bMoveMessages(sourceFolderProperites, destinationFolderProperites, mailIds, oParams);
                }
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
            }
            finally
            {
                handler?.gbLogout(true);
            }
            return false;
        }

        /// <summary>
        /// Same flow as gbMoveMails but calls bCopyMessages. There is no check that source and
        /// destination differ.
        /// </summary>
        public bool gbCopyMails(ClientInfo oClientInfo, int lSourceFolderID, int lDestinationFolderID, string sMailIDs, DynamicObject oParams)
        {
            EwsHandler handler = null;
            try
            {
                if (oParams == null)
                {
                    oParams = new DynamicObject();
                }
                if ((string.IsNullOrEmpty(sMailIDs) && oParams.get_bProp("AllFolderMails", false)))
                {
                    sMailIDs = FolderFunctions.gsGetFolderMailIDs(oClientInfo, lSourceFolderID);
                }
                DynamicObject sourceFolderProperites = EwsDBFunctions.goLoadFolderProperties(oClientInfo, lSourceFolderID);
                DynamicObject destinationFolderProperites = EwsDBFunctions.goLoadFolderProperties(oClientInfo, lDestinationFolderID);
                handler = new EwsHandler(oClientInfo);
                if (handler.bTryLogin(sourceFolderProperites, 3))
                {
                    string[] mailIds = sMailIDs.Split(new char[] { Convert.ToChar(";") });
                    return handler.bCopyMessages(sourceFolderProperites, destinationFolderProperites, mailIds, oParams);
                }
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
            }
            finally
            {
                handler?.gbLogout(true);
            }
            return false;
        }

        /// <summary>
        /// Pool callback layout: 0 ClientInfo, 1 source folder, 2 destination folder, 3 mail id, 4
        /// params.
        /// </summary>
        private void mMoveMail(object args)
        {
            Array oArgs = (Array)args;
            ClientInfo oClientInfo = (ClientInfo)oArgs.GetValue(0);
            int lSourceFolderID = (int)oArgs.GetValue(1);
            int lDestinationFolderID = (int)oArgs.GetValue(2);
            int lMailID = (int)oArgs.GetValue(3);
            DynamicObject oParams = (DynamicObject)oArgs.GetValue(4);
            this.gbMoveMail(oClientInfo, lSourceFolderID, lDestinationFolderID, lMailID, oParams);
        }

        /// <summary>
        /// Pool callback layout: 0 ClientInfo, 1 source folder, 2 destination folder, 3 id string,
        /// 4 params.
        /// </summary>
        private void mMoveMails(object args)
        {
            Array oArgs = (Array)args;
            ClientInfo oClientInfo = (ClientInfo)oArgs.GetValue(0);
            int lSourceFolderID = (int)oArgs.GetValue(1);
            int lDestinationFolderID = (int)oArgs.GetValue(2);
            string sMailIDs = (string)oArgs.GetValue(3);
            DynamicObject oParams = (DynamicObject)oArgs.GetValue(4);
            this.gbMoveMails(oClientInfo, lSourceFolderID, lDestinationFolderID, sMailIDs, oParams);
        }

        private void mCopyMails(object args)
        {
            Array oArgs = (Array)args;
            ClientInfo oClientInfo = (ClientInfo)oArgs.GetValue(0);
            int lSourceFolderID = (int)oArgs.GetValue(1);
            int lDestinationFolderID = (int)oArgs.GetValue(2);
            string sMailIDs = (string)oArgs.GetValue(3);
            DynamicObject oParams = (DynamicObject)oArgs.GetValue(4);
            this.gbCopyMails(oClientInfo, lSourceFolderID, lDestinationFolderID, sMailIDs, oParams);
        }

        /// <summary>
        /// A null ClientInfo returns false. Without a looked-up ClientInfo the upload runs
        /// synchronously and its result is returned. Otherwise the upload is queued and true means
        /// only that queueing succeeded.
        /// </summary>
        public bool gbStartUploadMails(ClientInfo oClientInfo, int lFolderID, string sMailIDs, DynamicObject oParams)
        {
            try
            {
                if (oClientInfo == null)
                {
                    return false;
                }
                ClientInfo info = this.mGetClientInfo(oClientInfo);
                if (info == null)
                {
                    return this.gbUploadMails(oClientInfo, lFolderID, sMailIDs, oParams);
                }
                object[] oArgs = new object[] { info, lFolderID, sMailIDs, oParams };
                ThreadPool.QueueUserWorkItem(new WaitCallback(this.mUploadMails), oArgs);
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Like gbStartUploadMail, except that the synchronous fallback's result is ignored. This
        /// method therefore returns true whenever nothing throws.
        /// </summary>
        public bool gbTryUploadMailAsync(ClientInfo oClientInfo, int lFolderID, int lMailID, DynamicObject oParams)
        {
            try
            {
                if (oClientInfo == null)
                {
                    return false;
                }
                ClientInfo info = this.mGetClientInfo(oClientInfo);
                if (info == null)
                {
                    this.gbUploadMail(oClientInfo, lFolderID, lMailID, oParams);
                }
                else
                {
                    object[] oArgs = new object[] { info, lFolderID, lMailID, oParams };
                    ThreadPool.QueueUserWorkItem(new WaitCallback(this.mUploadMail), oArgs);
                }
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// A folder id or mail id of 0 returns false without logging in. The returned value is
        /// bTryUploadMessage's result, which receives the folder properties, mail id, params and
        /// the argument 3.
        /// </summary>
        public bool gbUploadMail(ClientInfo oClientInfo, int lFolderID, int lMailID, DynamicObject oParams)
        {
            if ((lFolderID == 0) || (lMailID == 0))
            {
                return false;
            }
            EwsHandler handler = null;
            try
            {
                DynamicObject oFolder = EwsDBFunctions.goLoadFolderProperties(oClientInfo, lFolderID);
                handler = new EwsHandler(oClientInfo);
                if (handler.bTryLoginSelectFolder(oFolder, 3))
                {
                    return handler.bTryUploadMessage(oFolder, lMailID, oParams, 3);
                }
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
            }
            finally
            {
                handler?.gbLogout(true);
            }
            return false;
        }

        private void mUploadMails(object args)
        {
            Array oArgs = (Array)args;
            ClientInfo oClientInfo = (ClientInfo)oArgs.GetValue(0);
            int lFolderID = (int)oArgs.GetValue(1);
            string sMailIDs = (string)oArgs.GetValue(2);
            DynamicObject oParams = (DynamicObject)oArgs.GetValue(3);
            this.gbUploadMails(oClientInfo, lFolderID, sMailIDs, oParams);
        }

        /// <summary>
        /// Creates a params object if none was given, then sets "asynchronous" to -1 before
        /// uploading. Uploads started through gbStartUploadMail or gbTryUploadMailAsync on the pool
        /// carry this mark. Their synchronous fallbacks do not.
        /// </summary>
        private void mUploadMail(object args)
        {
            Array oArgs = (Array)args;
            ClientInfo oClientInfo = (ClientInfo)oArgs.GetValue(0);
            int lFolderID = (int)oArgs.GetValue(1);
            int lMailID = (int)oArgs.GetValue(2);
            DynamicObject oParams = (DynamicObject)oArgs.GetValue(3);
            if (oParams == null)
            {
                oParams = new DynamicObject();
            }
            oParams.set_Prop("asynchronous", -1);
            this.gbUploadMail(oClientInfo, lFolderID, lMailID, oParams);
        }

        /// <summary>
        /// Pushes local flag state to the server for the listed mails. AllFolderMails replaces any
        /// ids passed in, which differs from the delete, move and copy methods that use it only
        /// when no ids are given. Without a looked-up ClientInfo the worker runs on the calling
        /// thread with the caller's object.
        /// </summary>
        public bool gbUploadMailFlags(ClientInfo oClientInfo, int lFolderID, string sMailIDs, DynamicObject oParams)
        {
            try
            {
                if (oClientInfo == null)
                {
                    return false;
                }
                if ((oParams != null) && oParams.get_bProp("AllFolderMails", false))
                {
                    sMailIDs = FolderFunctions.gsGetFolderMailIDs(oClientInfo, lFolderID);
                }
                ClientInfo info = this.mGetClientInfo(oClientInfo);
                if (info == null)
                {
                    object[] parameter = new object[] { oClientInfo, lFolderID, sMailIDs };
                    this.mUploadMailFlags(parameter);
                }
                else
                {
                    object[] oArgs = new object[] { info, lFolderID, sMailIDs };
                    ThreadPool.QueueUserWorkItem(new WaitCallback(this.mUploadMailFlags), oArgs);
                }
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Every piece of the split id string is processed, including ones that convert to 0,
        /// because this loop has no check above zero. Each message's provider id is read from the
        /// database before its flags are uploaded.
        /// </summary>
        private void mUploadMailFlags(object args)
        {
            EwsHandler handler = null;
            ClientInfo oClientInfo = null;
            try
            {
                Array oArgs = (Array)args;
                oClientInfo = (ClientInfo)oArgs.GetValue(0);
                int lFolderID = (int)oArgs.GetValue(1);
                string sMailIDs = (string)oArgs.GetValue(2);
                DynamicObject oFolder = EwsDBFunctions.goLoadFolderProperties(oClientInfo, lFolderID);
                handler = new EwsHandler(oClientInfo);
                if (handler.bTryLoginSelectFolder(oFolder, 3))
                {
                    foreach (string sMailID in sMailIDs.Split(new char[] { Convert.ToChar(";") }))
                    {
                        int lMailID = DataTypeFunctions.glCInt(sMailID);
                        string sMessageUid = DBFunctions.gsGetMailMessageProviderID(oClientInfo, lMailID);
                        handler.mbUploadMessageFlags(oFolder, lMailID, sMessageUid);
                    }
                }
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
            }
            finally
            {
                handler?.gbLogout(true);
            }
        }

        /// <summary>
        /// Marks a folder as busy by setting SyncFolderInProgress to "-1" and recording the start
        /// time. The time is written as the current culture's short date and short time, which
        /// gives minute precision. mbMainFolderIsLocked parses it back with gdtCDate.
        /// </summary>
        private void mLockFolder(ClientInfo oClientInfo, int lFolderID)
        {
            FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "SyncFolderInProgress", "-1");
            FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "SyncFolderStartTime", DateTime.Now.ToShortDateString() + " " + DateTime.Now.ToShortTimeString());
        }

        /// <summary>
        /// Clears the busy flag and deletes the AutoSynchronProcess and AutoSynchronStart property
        /// rows of the same folder.
        /// </summary>
        private void mUnlockFolder(ClientInfo oClientInfo, int lFolderID)
        {
            FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "SyncFolderInProgress", "0");
            DataMethods2.glDBDelete(oClientInfo, "tdMailFolderProperties", "PropertyName IN ('AutoSynchronProcess','AutoSynchronStart') AND MailFolderID=" + lFolderID.ToString());
        }

        /// <summary>
        /// Background workers get only the requested folder id, so the main folder is resolved
        /// again here before unlocking.
        /// </summary>
        private void mUnlockMainFolder(ClientInfo oClientInfo, int lFolderID)
        {
            int lFolderId = EwsDBFunctions.glGetMainFolder(oClientInfo, lFolderID);
            this.mUnlockFolder(oClientInfo, lFolderId);
        }

        /// <summary>
        /// Always writes the main folder id into lMainFolderID, even when no lock is held. A lock
        /// is treated as expired once its start time plus MailSynchronTime minutes has passed. The
        /// setting defaults to "30", and values below 5 are replaced by 30. Example: a lock started
        /// at 10:00 with the setting 20 is released by any check at 10:20 or later, and the method
        /// returns false. With a setting of 3, the limit becomes 30 minutes. A start time that does
        /// not parse as a date keeps the lock in place indefinitely.
        /// </summary>
        private bool mbMainFolderIsLocked(ClientInfo oClientInfo, int lFolderId, ref int lMainFolderID)
        {
            lMainFolderID = EwsDBFunctions.glGetMainFolder(oClientInfo, lFolderId);
            bool bSyncInProgress = DataTypeFunctions.gbCBool(FolderFunctions.gsGetMailFolderProperty(oClientInfo, lMainFolderID, "SyncFolderInProgress"));
            if (bSyncInProgress)
            {
                DateTime dtSyncStart = DataTypeFunctions.gdtCDate(FolderFunctions.gsGetMailFolderProperty(oClientInfo, lMainFolderID, "SyncFolderStartTime"));
                if (DataTypeFunctions.gbDate(dtSyncStart))
                {
                    int lSyncMinutes = DataTypeFunctions.glCInt(Settings.gsGetSetting(oClientInfo, "MailSynchronTime", "30"));
                    if (lSyncMinutes < 5)
                    {
                        lSyncMinutes = 30;
                    }
                    if (dtSyncStart.AddMinutes(lSyncMinutes) <= DateTime.Now)
                    {
                        this.mUnlockFolder(oClientInfo, lMainFolderID);
                        return false;
                    }
                }
            }
            return bSyncInProgress;
        }

        /// <summary>
        /// Same pattern as gbStartUploadMail: false for a null ClientInfo, a synchronous delete
        /// with its result when no ClientInfo is found, otherwise queue and return true.
        /// </summary>
        public bool gbStartDeleteMail(ClientInfo oClientInfo, int lFolderID, int lMailID, DynamicObject oParams)
        {
            try
            {
                if (oClientInfo == null)
                {
                    return false;
                }
                ClientInfo info = this.mGetClientInfo(oClientInfo);
                if (info == null)
                {
                    return this.gbDeleteMail(oClientInfo, lFolderID, lMailID, oParams);
                }
                object[] oArgs = new object[] { info, lFolderID, lMailID, oParams };
                ThreadPool.QueueUserWorkItem(new WaitCallback(this.mDeleteMail), oArgs);
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Batch counterpart of gbStartDeleteMail. The synchronous fallback returns gbDeleteMails'
        /// result; the queued path returns true.
        /// </summary>
        public bool gbStartDeleteMails(ClientInfo oClientInfo, int lFolderID, string sMailIDs, DynamicObject oParams)
        {
            try
            {
                if (oClientInfo == null)
                {
                    return false;
                }
                ClientInfo info = this.mGetClientInfo(oClientInfo);
                if (info == null)
                {
                    return this.gbDeleteMails(oClientInfo, lFolderID, sMailIDs, oParams);
                }
                object[] oArgs = new object[] { info, lFolderID, sMailIDs, oParams };
                ThreadPool.QueueUserWorkItem(new WaitCallback(this.mDeleteMails), oArgs);
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// The synchronous fallback's result is not passed on, so the method returns true in both
        /// paths unless an exception occurs.
        /// </summary>
        public bool gbStartMoveMail(ClientInfo oClientInfo, int lSourceFolderID, int lDestinationFolderID, int lMailID, DynamicObject oParams)
        {
            try
            {
                if (oClientInfo == null)
                {
                    return false;
                }
                ClientInfo info = this.mGetClientInfo(oClientInfo);
                if (info == null)
                {
                    this.gbMoveMail(oClientInfo, lSourceFolderID, lDestinationFolderID, lMailID, oParams);
                }
                else
                {
                    object[] oArgs = new object[] { info, lSourceFolderID, lDestinationFolderID, lMailID, oParams };
                    ThreadPool.QueueUserWorkItem(new WaitCallback(this.mMoveMail), oArgs);
                }
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// As in gbStartMoveMail, the synchronous result is dropped. The queued path reassigns
        /// sAppPath from the caller before packing the arguments.
        /// </summary>
        public bool gbStartMoveMails(ClientInfo oClientInfo, int lSourceFolderID, int lDestinationFolderID, string sMailIDs, DynamicObject oParams)
        {
            try
            {
                if (oClientInfo == null)
                {
                    return false;
                }
                ClientInfo info = this.mGetClientInfo(oClientInfo);
                if (info == null)
                {
                    this.gbMoveMails(oClientInfo, lSourceFolderID, lDestinationFolderID, sMailIDs, oParams);
                }
                else
                {
                    info.sAppPath = oClientInfo.sAppPath;
                    object[] oArgs = new object[] { info, lSourceFolderID, lDestinationFolderID, sMailIDs, oParams };
                    ThreadPool.QueueUserWorkItem(new WaitCallback(this.mMoveMails), oArgs);
                }
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Copy counterpart of gbStartMoveMails, with the same handling of the fallback result and
        /// sAppPath.
        /// </summary>
        public bool gbStartCopyMails(ClientInfo oClientInfo, int lSourceFolderID, int lDestinationFolderID, string sMailIDs, DynamicObject oParams)
        {
            try
            {
                if (oClientInfo == null)
                {
                    return false;
                }
                ClientInfo info = this.mGetClientInfo(oClientInfo);
                if (info == null)
                {
                    this.gbCopyMails(oClientInfo, lSourceFolderID, lDestinationFolderID, sMailIDs, oParams);
                }
                else
                {
                    info.sAppPath = oClientInfo.sAppPath;
                    object[] oArgs = new object[] { info, lSourceFolderID, lDestinationFolderID, sMailIDs, oParams };
                    ThreadPool.QueueUserWorkItem(new WaitCallback(this.mCopyMails), oArgs);
                }
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Routes queued uploads through mUploadMail, so they are marked with "asynchronous" = -1.
        /// The synchronous fallback calls gbUploadMail directly and returns its result.
        /// </summary>
        public bool gbStartUploadMail(ClientInfo oClientInfo, int lFolderID, int lMailID, DynamicObject oParams)
        {
            try
            {
                if (oClientInfo == null)
                {
                    return false;
                }
                ClientInfo info = this.mGetClientInfo(oClientInfo);
                if (info == null)
                {
                    return this.gbUploadMail(oClientInfo, lFolderID, lMailID, oParams);
                }
                object[] oArgs = new object[] { info, lFolderID, lMailID, oParams };
                ThreadPool.QueueUserWorkItem(new WaitCallback(this.mUploadMail), oArgs);
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Stores each listed mail with mbStoreMessage in one session. Individual results are
        /// ignored, and the method returns true as soon as login succeeded and the loop finished.
        /// An empty id string or folder 0 returns false before login.
        /// </summary>
        public bool gbUploadMails(ClientInfo oClientInfo, int lFolderID, string sMailIDs, DynamicObject oParams)
        {
            if (string.IsNullOrEmpty(sMailIDs) || (lFolderID == 0))
            {
                return false;
            }
            EwsHandler handler = null;
            try
            {
                DynamicObject oFolder = EwsDBFunctions.goLoadFolderProperties(oClientInfo, lFolderID);
                handler = new EwsHandler(oClientInfo);
                if (handler.bTryLoginSelectFolder(oFolder, 3))
                {
                    foreach (string sMailID in sMailIDs.Split(new char[] { Convert.ToChar(";") }))
                    {
                        handler.mbStoreMessage(oFolder, DataTypeFunctions.glCInt(sMailID), oParams);
                    }
                    return true;
                }
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
            }
            finally
            {
                handler?.gbLogout(true);
            }
            return false;
        }

        /// <summary>
        /// Reloads a mail from the server only when three conditions hold: its folder id is
        /// nonzero, the mail is encrypted, and the folder type name starts with "mfEWS". If any of
        /// them fails, it returns false without contacting the server. oParams must carry the EMail
        /// under "Mail".
        /// </summary>
        public bool gbReloadMail(ClientInfo oClientInfo, DynamicObject oParams)
        {
            EwsHandler handler = null;
            try
            {
                EMail oMail = (EMail)oParams.get_oProp("Mail", null);
                if (!((oMail.lFolderID != 0) && oMail.bIsEncrypted) || !FolderFunctions.gsGetFolderTypeName(oClientInfo, oMail.lFolderID).StartsWith("mfEWS"))
                {
                    return false;
                }
                DynamicObject oFolder = EwsDBFunctions.goLoadFolderProperties(oClientInfo, oMail.lFolderID);
                handler = new EwsHandler(oClientInfo);
                if (handler.bTryLoginSelectFolder(oFolder, 3))
                {
                    // Without a "MailCertificate" entry, the default pair (key 0, null value) is
                    // passed to the handler.
                    KeyValuePair<int, string> mailCertificate = new KeyValuePair<int, string>();
                    if (oParams.bPropExists("MailCertificate"))
                    {
                        mailCertificate = (KeyValuePair<int, string>)oParams.get_oProp("MailCertificate", null);
                    }
                    return handler.gbReloadMail(oMail, mailCertificate);
                }
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
            }
            finally
            {
                handler?.gbLogout(true);
            }
            return false;
        }

        /// <summary>
        /// Sends a simple message built from the string properties From, To, Subject and Body, each
        /// defaulting to empty. Login uses the given folder's properties, and true is returned once
        /// the handler call finishes without an exception.
        /// </summary>
        public bool gbSendMessage(ClientInfo oClientInfo, int lFolderID, DynamicObject oParams)
        {
            EwsHandler handler = null;
            try
            {
                DynamicObject oFolder = EwsDBFunctions.goLoadFolderProperties(oClientInfo, lFolderID);
                handler = new EwsHandler(oClientInfo);
                if (handler.bTryLogin(oFolder, 3))
                {
                    handler.mSendMessage(oParams.get_sProp("From", ""), oParams.get_sProp("To", ""), oParams.get_sProp("Subject", ""), oParams.get_sProp("Body", ""));
                    return true;
                }
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
            }
            finally
            {
                handler?.gbLogout(true);
            }
            return false;
        }

        /// <summary>
        /// Sends a prepared MailMessage. It is sent without a target folder when the folder has no
        /// EwsFolderId or has a non-empty Server property. Otherwise the stored id is converted to
        /// EwsFolderId and passed with the message.
        /// </summary>
        public bool gbSendMessage(ClientInfo oClientInfo, int lFolderID, MailMessage oMailMessage)
        {
            EwsHandler handler = null;
            try
            {
                DynamicObject oFolder = EwsDBFunctions.goLoadFolderProperties(oClientInfo, lFolderID);
                handler = new EwsHandler(oClientInfo);
                if (handler.bTryLogin(oFolder, 3))
                {
                    string sEwsFolderId = oFolder.get_sProp("EwsFolderId", "");
                    if (string.IsNullOrEmpty(sEwsFolderId) || !string.IsNullOrEmpty(oFolder.get_sProp("Server", "")))
                    {                        
                        handler.mSendMessage(oMailMessage);
                    }
                    else
                    {
                        handler.mSendMessage(oMailMessage, (EwsFolderId)sEwsFolderId);
                    }

                    return true;
                }
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
            }
            finally
            {
                handler?.gbLogout(true);
            }
            return false;
        }

        /// <summary>
        /// Pool-thread version of the MailMessage send, with the same folder rule. No caller is
        /// waiting for a result, so a failure is also written to the folder's mail error log. That
        /// entry holds the translated subject label and subject, a line break, and the translated
        /// error label with the message text.
        /// </summary>
        private void mSendMessageAsync(object args)
        {
            Array oArgs = (Array)args;
            ClientInfo oClientInfo = (ClientInfo)oArgs.GetValue(0);
            int lFolderID = (int)oArgs.GetValue(1);
            MailMessage oMailMessage = (MailMessage)oArgs.GetValue(2);
            EwsHandler handler = null;
            try
            {
                DynamicObject oFolder = EwsDBFunctions.goLoadFolderProperties(oClientInfo, lFolderID);
                handler = new EwsHandler(oClientInfo);
                if (handler.bTryLogin(oFolder, 3))
                {
                    string sEwsFolderId = oFolder.get_sProp("EwsFolderId", "");
                    if (string.IsNullOrEmpty(sEwsFolderId) || !string.IsNullOrEmpty(oFolder.get_sProp("Server", "")))
                    {
                        handler.mSendMessage(oMailMessage);
                    }
                    else
                    {
                        handler.mSendMessage(oMailMessage, (EwsFolderId)sEwsFolderId);
                    }
                }
            }
            catch (Exception exception)
            {
                string sErrorText = Dictionary.gsTranslate(oClientInfo, "Betreff") + ": " + oMailMessage.Subject + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, "Fehler") + ": " + exception.Message;
                MailTools.MailTools.gbAddMailErrorLog(oClientInfo, lFolderID, sErrorText, Dictionary.gsTranslate(oClientInfo, "Fehler bei Mailversand"));
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
            }
            finally
            {
                handler?.gbLogout(true);
            }
        }

        /// <summary>
        /// Explicit IMAP interface member that returns the EWS subfolder list, so callers using
        /// IMailFolderImap get the same result as goGetEwsSubFolders.
        /// </summary>
        List<string> IMailFolderImap.goGetImapSubFolders(ClientInfo oClientInfo, int lBaseFolderID, string sFolderName)
        {
            return goGetEwsSubFolders(oClientInfo, lBaseFolderID, sFolderName);
        }

        /// <summary>
        /// Queues mSendMessageAsync with the looked-up ClientInfo and returns true once queued.
        /// Delivery failures show up only in the mail error log, the event log and that
        /// ClientInfo's oErrors.
        /// </summary>
        public bool gbSendMessageAsync(ClientInfo oClientInfo, int lFolderID, MailMessage oMailMessage)
        {
            try
            {
                if (oClientInfo == null)
                {
                    return false;
                }
                ClientInfo info = this.mGetClientInfo(oClientInfo);
                info.sAppPath = oClientInfo.sAppPath;
                object[] oArgs = new object[] { info, lFolderID, oMailMessage };
                ThreadPool.QueueUserWorkItem(new WaitCallback(this.mSendMessageAsync), oArgs);
            }
            catch (Exception exception)
            {
                oClientInfo.LogSysEvent(exception.ToString(), wfEnumEventLogEntryTypes.Error);
                oClientInfo.oErrors.bAdd(exception.Message);
                return false;
            }
            return true;
        }
    }
}
