/*
 * Base class for synchronising a folder against an Exchange service. Subclasses supply the local
 * sync, the remote sync and the removal of pending local deletions. gSync chooses which of them to
 * run from a direction code, and goGetConnectionFolder resolves the folder to work on.
 */
using Microsoft.Exchange.WebServices.Data;
using dorrador.Sys.Data;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Base.ExchangeConnector
{
    public abstract class SyncMethods
    {
        protected FolderId moFolder;
        protected ClientInfo moClientInfo;
        protected ExchangeVersion moEWSVersion;
        protected ExchangeService moExchangeService;

        protected bool mbLogInfo;

        protected WellKnownFolderName mlFolder;

        protected int mlConnectionID;
        protected string msOwner;

        public FolderId oFolder { get { return moFolder; } }
        public bool LogInfo {  get { return mbLogInfo; } }
        
        #region gSync
        public abstract void gSyncLocalItems();
        public abstract void gSyncRemoteItems();
        public abstract void gDeleteLocalPendingItems();

        /// <summary>
        /// Direction 2 runs only the remote sync, and 1 runs the local sync followed by pending
        /// deletions. Direction 3 does both, remote first; any other value does nothing.
        /// </summary>
        public void gSync(int lSyncDirection)
        {
            if (lSyncDirection == 2 || lSyncDirection == 3) gSyncRemoteItems();

            if (lSyncDirection == 1 || lSyncDirection == 3)
            {
                gSyncLocalItems();
                gDeleteLocalPendingItems();
            }
        }
        #endregion

        /// <summary>
        /// A non-empty ID that fails to parse falls back to the well-known folder in mlFolder, the
        /// same as an empty ID. The result is null if both attempts fail.
        /// </summary>
        protected FolderId goGetConnectionFolder(ClientInfo oClientInfo, string sFolderID)
        {
            FolderId oFolder = null;

            // Prüfen ob Datenverbindung mit Standardfolder arbeitet
            if (sFolderID.Length > 0)
            {
                try { oFolder = new FolderId(sFolderID); }
                catch { oFolder = null; }
            }

            // wenn nicht, dann falsche ID im Funktionsparameter übergeben, dann Standardfolder verwenden
            if (oFolder == null)
            {
                try { oFolder = new FolderId(mlFolder); }
                catch { oFolder = null; }
            }

            return oFolder;
        }
    }
}
