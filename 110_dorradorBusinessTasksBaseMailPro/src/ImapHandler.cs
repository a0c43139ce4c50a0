/*
 * Wraps one Rebex IMAP connection (moImap) and keeps the mail database in step with the server in
 * both directions. gbLogin or bTryLogin has to succeed before anything else, because every other
 * member uses moImap, which is null before a login and after gbLogout. IMAP UIDs are only unique
 * within a mailbox, so calls that act on a UID (fetch, delete, expunge, flags) depend on the
 * folder that lSelectFolder opened last. Server messages go through MessageMime into tdMailInfos
 * with their UID as MessageProviderID. Database mails are stored or moved on the server, and the
 * UID the server returns is written back to the same column.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Rebex.Net;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Base.MailProvider.Pop3;

namespace dorrador.BusinessTasks.Base.MailProvider.Imap
{
    /// <summary>
    /// One IMAP session of a mail account. The login data (Server, Port, User, UseSSL, the
    /// password, LogInfo) are the properties of the account's main folder; each database folder
    /// names its server folder in ImapFolderName, and a stored mail keeps its server UID in
    /// tdMailInfos.MessageProviderID.
    /// </summary>
    public class ImapHandler
    {
        private readonly ClientInfo moClientInfo;
        /// <summary>
        /// Null until gbLogin connects; gbLogout disposes it and sets it back to null.
        /// </summary>
        private Rebex.Net.Imap moImap;
        /// <summary>
        /// The server name of the last folder that was selected; a failed select keeps the previous
        /// name.
        /// </summary>
        private string msSelectedFolder = "";

        /// <summary>
        /// Reloaded from the main folder's LogInfo on every login; only when it is true do login
        /// errors also go to the system event log.
        /// </summary>
        public bool bLogInfo;

        public ImapHandler(ClientInfo oClientInfo)
        {
            moClientInfo = oClientInfo;
        }

        /// <summary>
        /// The server's hierarchy separator, used below both to join folder paths and to split
        /// them.
        /// </summary>
        public string FolderDelimiter => moImap.Delimiter;

        /// <summary>
        /// Logs in with the main folder's account. As POP3's PopClient.gbLogin: a success clears the
        /// folder's error log and FailureCount; a failure goes into the client's errors, the event
        /// log (with LogInfo) and the folder's error log, and counts in FailureCount (the timer's back-off).
        /// </summary>
        public bool gbLogin(DynamicObject oFolder)
        {
            // Connection data comes from the main folder even when oFolder is a subfolder, while
            // FailureCount and the error log are kept on oFolder's own ID.
            int lFolderID = oFolder.get_lProp("FolderID", 0), lMainFolderID = FolderFunctions.glGetMainFolder(moClientInfo, lFolderID);
            DynamicObject oMain = FolderFunctions.goLoadFolderProperties(moClientInfo, lMainFolderID);
            bLogInfo = oMain.get_bProp("LogInfo", false);
            try
            {
                // Any earlier connection is force-closed first, so a repeated login never leaves a
                // second session open; errors while closing are ignored.
                gbLogout(true);
                moImap = new Rebex.Net.Imap();
                // UseSSL means TLS from the start of the connection (implicit), with no upgrade;
                // the port falls back to 143 when the property is missing.
                moImap.Connect(oMain.get_sProp("Server", ""), oMain.get_lProp("Port", 143), oMain.get_bProp("UseSSL", false) ? SslMode.Implicit : SslMode.None);
                moImap.Login(oMain.get_sProp("User", ""), PasswordHandler.gsGetDecryptedPasswordEncryptTable(moClientInfo, lMainFolderID, true));
                FolderFunctions.gbUpdateMailFolderProperties(moClientInfo, lFolderID, "FailureCount", "0");
                MailTools.MailTools.gbClearMailErrorLog(moClientInfo, lFolderID);
                return true;
            }
            catch (Exception ex)
            {
                string sError = dorrador.Sys.Main.Dictionary.gsTranslate(moClientInfo, "Anmeldung am Mailserver fehlgeschlagen.") + "\r\nUser:\t" + oMain.get_sProp("User", "") +
                    "\r\nServer:  " + oMain.get_sProp("Server", "") + ":" + oMain.get_lProp("Port", 143) + "\r\nError:   " + ex.Message;
                moClientInfo.oErrors.bAdd(sError);
                if (bLogInfo) moClientInfo.LogSysEvent(sError, wfEnumEventLogEntryTypes.wfError);
                MailTools.MailTools.gbAddMailErrorLog(moClientInfo, lFolderID, dorrador.Sys.Main.Dictionary.gsTranslate(moClientInfo,
                    "gbLogin: Die Verbindung zum Mailserver konnte nicht hergestellt werden (FolderID:$1$).").Replace("$1$", lFolderID.ToString()));
                FolderFunctions.glUpdateLoginErrorCount(moClientInfo, lFolderID);
                return false;
            }
        }

        /// <summary>
        /// Each try is a full new login, and each failed try counts in FailureCount. With lTries =
        /// 3, failing twice and then succeeding returns true, and a count of 0 or less returns
        /// false without trying.
        /// </summary>
        public bool bTryLogin(DynamicObject oFolder, int lTries)
        {
            for (int i = 0; i < lTries; i++)
                if (gbLogin(oFolder)) return true;
            return false;
        }

        /// <summary>
        /// The &amp;&amp; makes the folder get selected only after a login succeeds; it is always
        /// opened read-write.
        /// </summary>
        public bool bTryLoginSelectFolder(DynamicObject oFolder, int lTries) => bTryLogin(oFolder, lTries) && lSelectFolder(oFolder, false) != -1;

        /// <summary>Opens the folder's server folder; its message count, -1 when it can't be opened.</summary>
        public long lSelectFolder(DynamicObject oFolder, bool bReadOnly)
        {
            try
            {
                // Selecting throws when the server folder can't be opened; the catch turns that
                // into -1 and records the message.
                long lCount = moImap.SelectFolder(oFolder.get_sProp("ImapFolderName", ""));
                msSelectedFolder = oFolder.get_sProp("ImapFolderName", "");
                return lCount;
            }
            catch (Exception ex)
            {
                moClientInfo.oErrors.bAdd(ex.Message);
                return -1;
            }
        }

        public bool gbLogout(bool bForce)
        {
            if (moImap == null) return true;
            try { moImap.Disconnect(); }
            catch (Exception ex) { if (!bForce) { moClientInfo.oErrors.bAdd(ex.Message); return false; } }
            finally { moImap.Dispose(); moImap = null; }
            return true;
        }

        public bool bFolderExists(string sFolderName) => moImap.FolderExists(sFolderName);
        public ImapFolder GetFolderInfo(string sFolderName) => moImap.GetFolderInfo(sFolderName);
        public void DeleteFolder(string sFolderName) => moImap.DeleteFolder(sFolderName);
        public void RenameFolder(string sOldName, string sNewName) => moImap.RenameFolder(sOldName, sNewName);
        public void Subscribe(string sFolderName) => moImap.Subscribe(sFolderName);
        public void Unsubscribe(string sFolderName) => moImap.Unsubscribe(sFolderName);
        public bool bCheckServerUniqueIdPlusExtension() => moImap.UniqueIdPlus;

        /// <summary>
        /// The prefix test returns every descendant, not just the direct children. With "/" as
        /// delimiter, "INBOX" matches "INBOX/A" and "INBOX/A/B" but not "INBOXOLD".
        /// </summary>
        public List<string> GetImapSubFolders(string sFolderName) =>
            moImap.GetFolderList().Select(o => o.Name).Where(s => s.StartsWith(sFolderName + FolderDelimiter)).ToList();

        public bool gbHasSubFolders(string sFolderName) => GetImapSubFolders(sFolderName).Count > 0;

        public Dictionary<string, ImapFolderProperties> GetFolderPropertiesList() =>
            moImap.GetFolderList().ToDictionary(o => o.Name, o => new ImapFolderProperties { Name = o.Name, IsSelectable = o.IsSelectable, Subscribed = o.IsSubscribed });

        /// <summary>Creates the server folder for the database folder lInsertFolderID below sBaseFolderName.</summary>
        public bool gbCreateFolder(int lBaseFolderID, string sBaseFolderName, int lInsertFolderID, string sInsertFolderName)
        {
            // The stored path joins base and new name with the server delimiter: base "INBOX",
            // name "Archive" and "." give "INBOX.Archive". An empty base makes a top-level folder.
            moImap.CreateFolder(sBaseFolderName, sInsertFolderName);
            string sName = string.IsNullOrEmpty(sBaseFolderName) ? sInsertFolderName : sBaseFolderName + FolderDelimiter + sInsertFolderName;
            return FolderFunctions.gbUpdateMailFolderProperties(moClientInfo, lInsertFolderID, "ImapFolderName", sName);
        }

        /// <summary>Makes a database folder below the main folder for every server folder that has none.</summary>
        public bool gbRefreshFolderStructure(DynamicObject oFolder, int lMainFolderID)
        {
            // New database folders take the owner and folder type of the main folder.
            string sOwner = FolderFunctions.gsGetFolderOwner(moClientInfo, lMainFolderID);
            string sType = FolderFunctions.gsGetFolderTypeName(moClientInfo, lMainFolderID);
            foreach (ImapFolder o in moImap.GetFolderList().Where(x => x.IsSelectable))
            {
                QueryParams p = new QueryParams("Name", o.Name);
                // The match looks only at the property value, in the folders of every account, so
                // a path that is already mapped anywhere is skipped. Writing ImapFolderName below
                // is what makes later runs skip this folder too.
                if (DataMethods.gbDBExistsPQ(moClientInfo, "1", "tdMailFolderProperties", "PropertyName='ImapFolderName' AND PropertyValue=@Name", p)) continue;
                int lFolderID = RecordID.glGetNextRecordID(moClientInfo, "tdMailFolders");
                // The parent path is everything before the last delimiter and the short name
                // everything after it. "INBOX/Work/Done" with "/" gives parent "INBOX/Work" and
                // name "Done", while "Archive" gives parent "" and name "Archive".
                string sParent = o.Name.Contains(FolderDelimiter) ? o.Name.Remove(o.Name.LastIndexOf(FolderDelimiter)) : "";
                p.AddParamInt("ID", lFolderID);
                p.AddParamString("Short", o.Name.Substring(sParent.Length == 0 ? 0 : sParent.Length + FolderDelimiter.Length));
                p.AddParamString("Type", sType);
                p.AddParamString("Owner", sOwner);
                // The parent is the database folder already mapped to the parent path, or the main
                // folder when the path is empty or not yet mapped. The listing order therefore
                // decides the nesting: a child seen before its parent lands under the main folder.
                p.AddParamInt("Parent", sParent == "" ? lMainFolderID : DataTypeFunctions.glCInt(DataMethods.glGetDBValuePQ(moClientInfo, "MailFolderID", "tdMailFolderProperties",
                    "PropertyName='ImapFolderName' AND PropertyValue=@P", new QueryParams("P", sParent), lMainFolderID)));
                DataMethods2.glDBExecutePQ(moClientInfo, "INSERT INTO tdMailFolders (MailFolderID,MailFolderName,MailFolderType,ParentFolderID,Owner) VALUES (@ID,@Short,@Type,@Parent,@Owner)", p);
                FolderFunctions.gbUpdateMailFolderProperties(moClientInfo, lFolderID, "ImapFolderName", o.Name);
            }
            return true;
        }

        /// <summary>
        /// Brings each folder in step with its server folder: server mails not stored yet are
        /// fetched into the folder; stored mails whose UID the server no longer has are removed.
        /// </summary>
        public bool gbSyncFolder(ArrayList oFolders, DynamicObject oParams)
        {
            foreach (DynamicObject oFolder in oFolders)
            {
                int lFolderID = oFolder.get_lProp("FolderID", 0);
                // A folder that can't be selected is skipped; lSelectFolder has already recorded
                // the error.
                if (lSelectFolder(oFolder, false) == -1) continue;
                // The server's UID list is read once and serves both directions: fetching what is
                // missing locally and removing what the server no longer has.
                List<string> colUids = moImap.GetMessageUids();
                MessageMime oMime = new MessageMime();
                foreach (string sUid in colUids)
                {
                    if (ImapDBFunctions.fsGetMailID(moClientInfo, sUid, lFolderID) != 0) continue;
                    int lMailID = 0;
                    // A fresh MessageMime has bCheckExists false, so no Message-ID check is made
                    // and each UID unknown in this folder is fetched in full and saved with that
                    // UID.
                    oMime.gbSaveMail(moClientInfo, null, lFolderID, sUid, ref lMailID, false, "", false, moImap.GetMessage(sUid));
                }
                Recordset rs = ImapDBFunctions.frsGetLocalFolderMails(moClientInfo, lFolderID);
                // Comparison is by exact string between the stored MessageProviderID and the
                // server UIDs; mails that are not in the list are deleted completely from the
                // database.
                for (; !rs.EOF; rs.MoveNext())
                    if (!colUids.Contains(rs["MessageProviderID"].sValue))
                        new EMail { lMailID = rs["MailID"].lValue }.gbDeleteComplete(moClientInfo, true, "", false);
            }
            // Returns true even when folders were skipped; per-folder failures show up only in the
            // client's errors.
            return true;
        }

        /// <summary>
        /// Looks up the stored UID of the mail and deletes that UID in the currently selected
        /// folder.
        /// </summary>
        public bool bDeleteMessage(int lMailID) => bDeleteMessage(DBFunctions.gsGetMailMessageProviderID(moClientInfo, lMailID));

        public bool bDeleteMessage(string sMessageProviderID) => moImap.DeleteMessage(sMessageProviderID);

        /// <summary>
        /// Permanently removes the messages that are marked deleted in the selected folder (IMAP
        /// expunge), which makes earlier bDeleteMessage calls final.
        /// </summary>
        public bool bExpungeSelectedFolder()
        {
            moImap.Purge();
            return true;
        }

        /// <summary>Moves a mail on the server and the database to the target folder.</summary>
        public bool bMoveMessage(DynamicObject oSource, DynamicObject oTarget, int lMailID, DynamicObject oParams) =>
            bMoveMessage2(oSource, oTarget, new[] { lMailID.ToString() }, oParams);

        public bool bMoveMessage2(DynamicObject oSource, DynamicObject oTarget, string[] asMailIDs, DynamicObject oParams)
        {
            if (lSelectFolder(oSource, false) == -1) return false;
            // IDs are parsed to numbers, and those that parse to 0 are dropped, as are duplicates:
            // {"12","x","12"} leaves only 12. Each ID is then keyed by its stored UID for the
            // server move.
            Dictionary<string, int> colMails = asMailIDs.Select(s => DataTypeFunctions.glCInt(s)).Where(l => l != 0).Distinct()
                .ToDictionary(l => DBFunctions.gsGetMailMessageProviderID(moClientInfo, l), l => l);
            // The result maps each source UID to its new UID in the target folder.
            Dictionary<string, string> colNew = moImap.MoveMessages(colMails.Keys, oTarget.get_sProp("ImapFolderName", ""));
            foreach (KeyValuePair<string, int> o in colMails)
            {
                QueryParams p = new QueryParams("Folder", oTarget.get_lProp("FolderID", 0));
                // Every row is moved to the target folder in the database. A mail with no new UID
                // gets an empty MessageProviderID.
                p.AddParamString("Uid", colNew.ContainsKey(o.Key) ? colNew[o.Key] : "");
                p.AddParamInt("MailID", o.Value);
                DataMethods2.glDBUpdatePQ(moClientInfo, "tdMailInfos", "FolderID=@Folder, OrigFolderID=@Folder, MessageProviderID=@Uid", "MailID=@MailID", p);
            }
            // True only when the server returned a new UID for every mail that was asked for.
            return colNew.Count == colMails.Count;
        }

        public bool bTryUploadMessage(DynamicObject oFolder, int lMailID, DynamicObject oParams, int lTries)
        {
            // Every try loads the mail and stores it again, with the same pattern as bTryLogin.
            for (int i = 0; i < lTries; i++)
                if (bUploadMessage(oFolder, lMailID, oParams)) return true;
            return false;
        }

        /// <summary>Stores a mail of the database in the folder's server folder and remembers its UID there.</summary>
        public bool bUploadMessage(DynamicObject oFolder, int lMailID, DynamicObject oParams)
        {
            EMail oMail = new EMail();
            if (!oMail.gbLoadInfo(moClientInfo, lMailID)) return false;
            // The mail is written to a file, read back as raw bytes for the server, and then the
            // file is deleted.
            string sFile = oMail.gsSaveMailToDisk(moClientInfo, true);
            string sUid = moImap.StoreMessage(oFolder.get_sProp("ImapFolderName", ""), System.IO.File.ReadAllBytes(sFile), true);
            System.IO.File.Delete(sFile);
            QueryParams p = new QueryParams("Folder", oFolder.get_lProp("FolderID", 0));
            p.AddParamString("Uid", sUid);
            p.AddParamInt("MailID", lMailID);
            // True only when exactly one tdMailInfos row took the new folder and UID.
            return DataMethods2.glDBUpdatePQ(moClientInfo, "tdMailInfos", "FolderID=@Folder, OrigFolderID=@Folder, MessageProviderID=@Uid", "MailID=@MailID", p) == 1;
        }

        /// <summary>Sets the mail's read (tdMailReads) and answered (AnswerState) flags on the server.</summary>
        public bool gbUploadMessageFlags(DynamicObject oFolder, int lMailID, string sUser)
        {
            string sUid = DBFunctions.gsGetMailMessageProviderID(moClientInfo, lMailID);
            if (string.IsNullOrEmpty(sUid)) return false;
            // The mail counts as read when any tdMailReads row exists for it, whichever user wrote
            // it.
            bool bRead = DataMethods.gbDBExistsPQ(moClientInfo, "1", "tdMailReads", "MailID=@ID", new QueryParams("ID", lMailID));
            // Answered is set whenever the stored AnswerState is non-zero.
            moImap.SetFlags(sUid, bRead, ImapDBFunctions.flGetMailAnswerState(moClientInfo, lMailID) != 0);
            return true;
        }

        /// <summary>Reads the mail again from the server into the store (same MailID).</summary>
        public bool gbReloadMail(EMail oMail, KeyValuePair<int, string> oCertificate)
        {
            string sUid = DBFunctions.gsGetMailMessageProviderID(moClientInfo, oMail.lMailID);
            if (string.IsNullOrEmpty(sUid)) return false;
            // Parses the full message fresh from the server into the mail's current folder.
            EMail oNew = new MessageMime().goParseMail(moClientInfo, moImap.GetMessage(sUid), oMail.lFolderID, false);
            // ID and owner are copied from the loaded mail so that saving targets the existing
            // record and owner instead of creating a new mail.
            oNew.lMailID = oMail.lMailID;
            oNew.sOwner = oMail.sOwner;
            return oNew.gbSaveInfo(moClientInfo, oMail.sOwner);
        }
    }
}
