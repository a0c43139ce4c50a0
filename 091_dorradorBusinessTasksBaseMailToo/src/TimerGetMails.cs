/*
 * Acts as a timer event handler whose OnBefore pass walks the active auto-synchronized POP3, IMAP
 * and EWS mail folders, always taking the one with the oldest LastTimerTick, and fetches their
 * mails until a time window or limit ends. When no folder has auto-sync on, it moves the
 * database's LastTimerTick ahead instead, unless a setting or a TimerServiceHandler property stops
 * it. Each folder is stamped with the current time before any checks, so the next query moves on
 * to another folder. An AutoSynchronProcess property row acts as a lock across runs, with
 * stale-lock timeouts and a failure-count backoff. OnAfter and OnInfo do nothing.
 */
using System;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Email;
using System.Net.NetworkInformation;
using dorrador.Sys.Permissions;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Base.MailTools
{
    public class TimerGetMails : dorrador.Sys.Main.ISysEvents
    {
        /// <summary>
        /// Empty, so bError and sMsg come back unchanged.
        /// </summary>
        public void OnAfter(dorrador.Sys.Data.ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bError, ref string sMsg)
        {

        }
        public void OnBefore(dorrador.Sys.Data.ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bCancel, ref string sMsg)
        {

            if (DataMethods.glGetDBCount(oClientInfo, "tdMailFolderProperties INNER JOIN tdMailFolders on tdMailFolderProperties.MailFolderID = tdMailFolders.MailFolderID", "PropertyName='AutoSynchron' and PropertyValue='-1' AND tdMailFolders.InActive=0") == 0)
            {
                if(DataTypeFunctions.gsCStr(Settings.gvntGetSetting(oClientInfo, "SetLastTimerTick", "")) == "NO")
                {
                    return;
                }
                if (DataMethods.gbDBExists(oClientInfo, "PropertyName", "tdGeneralProperties", "PropertyName like 'TimerServiceHandler%' AND PropertyValue='-1'"))
                {
                    return;
                }
                // Moves the database tick to two days ahead at 01:00; a run at any hour on Monday
                // stores Wednesday 01:00. While MailTimer_WaitForLastTick is -1, the check below
                // ends each later run until that moment has passed.
                DataMethods2.glDBUpdate(oClientInfo, "tsDatabases", "LastTimerTick=" + DataTools.gsDateTime2Sql(DateTime.Today.AddDays(2).AddHours(1)) + "", "DatabaseName = " + DataTools.gsStr2Sql(oClientInfo.oClientProperties.get_sCurrentDatabase(false)), PublicEnums.wfEnumDataSources.wfDataSourceData);
                return;
            }
            if (Settings.gsGetSetting(oClientInfo, "MailTimer_WaitForLastTick", "") == "-1")
            {
                // With no row, the default new DateTime(0) lies in the past, so the run goes on.
                DateTime dtTick = DataMethods.gdtGetDBValue(oClientInfo, "LastTimerTick", "tsDatabases", "DatabaseName = " + oClientInfo.oClientProperties.get_sCurrentDatabase(false).gs2Sql(), new DateTime(0), PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (dtTick > DateTime.Now)
                {
                    return;
                }
            }
            // Holds the first folder handled in this run; when the oldest-tick query returns it
            // again, every eligible folder has had one turn and the run ends.
            int lLastFolderID = 0;

            bool bDebug = DataTypeFunctions.gbCBool(oClientInfo.oSessionCache.glGetValue("TimerService", "Mail", "DebugMessages", 0));

            // A start time in the future is clamped to now, so the loop window can never reach
            // past now plus AddMinutes and AddSeconds.
            DateTime dtStartTime = DataTypeFunctions.gdtCDate(oClientInfo.oSessionCache.gsGetValue("TimerService", "Time", "Start", ""));
            if (dtStartTime > DateTime.Now)
                dtStartTime = DateTime.Now;
            // Minutes after which an in-progress flag or AutoSynchronProcess marker counts as
            // stale; values below 1 fall back to 30.
            int lSynchronTime = DataTypeFunctions.glCInt(Settings.gsGetSetting(oClientInfo, "MailSynchronTime", "30"));
            if (lSynchronTime < 1)
                lSynchronTime = 30;

            int lSleepTime = DataTypeFunctions.glCInt(Settings.gsGetSetting(oClientInfo, "DelayMailSynchronTime", "50"));

            // A stored 20 is treated the same as no row, so the MailSynchronAddMinutes setting
            // then decides; a stored 15 wins over the setting.
            int lAddMinutes = DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdMailFolderProperties", "MailFolderID=0 AND PropertyName = 'AddMinutes'", 20); //default 20
            if (lAddMinutes == 20)
                lAddMinutes = DataTypeFunctions.glCInt(Settings.gsGetSetting(oClientInfo, "MailSynchronAddMinutes", "20")); //default 20

            int lAddSeconds = DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdMailFolderProperties", "MailFolderID=0 AND PropertyName = 'AddSeconds'", 0);
            if (lAddSeconds == 0)
                lAddSeconds = DataTypeFunctions.glCInt(Settings.gsGetSetting(oClientInfo, "MailSynchronAddSeconds", "0"));

            DateTime dtTime = DateTime.Now;
            int lDatabaseMaxMailSyncSeconds = DataTypeFunctions.glCInt(Settings.gsGetSetting(oClientInfo, "DatabaseMaxMailSyncSeconds", "0"));


            // With a start time of 10:00, 20 minutes and 0 seconds, no new folder is started after
            // 10:20.
            while (dtStartTime.AddMinutes(lAddMinutes).AddSeconds(lAddSeconds) > DateTime.Now)
            {

                // Counted from entry into this method, not from the session start time; 0 turns
                // this limit off.
                if (lDatabaseMaxMailSyncSeconds > 0 && dtTime.AddSeconds(lDatabaseMaxMailSyncSeconds) < DateTime.Now) //zeitlich begrenzuung
                {
                    return;
                }

                // A nonzero cancel reason ends the run and is cleared first, so it stops only this
                // run.
                if (oClientInfo.oSessionCache.glGetValue("TimerService", "CancelThread", "Reason", 0) != 0)
                {
                    oClientInfo.oSessionCache.gbClearValue("TimerService", "CancelThread", "Reason");
                    return;
                }

                int lFolderID;
                Recordset rsFolder;
                // Top 1 ordered by LastTimerTick ascending picks the folder visited least
                // recently; when no folder matches, the run ends.
                rsFolder = DataMethods.grsGetDBRecordset(oClientInfo, "top 1 tdMailFolders.MailFolderID", "tdMailFolderProperties INNER JOIN tdMailFolders on tdMailFolderProperties.MailFolderID=tdMailFolders.MailFolderID", "PropertyName='AutoSynchron' AND PropertyValue='-1' AND tdMailFolders.InActive=0  AND tdMailFolders.MailFolderType IN ('mfPOP3','mfIMAP','mfEWS')", "", "LastTimerTick asc");
                if (rsFolder.EOF)
                    return;
                lFolderID = rsFolder["MailFolderID"].lValue;

                if (lLastFolderID == lFolderID)
                    return;

                if (lLastFolderID == 0)
                    lLastFolderID = lFolderID;

                // Pause before each folder; zero or a negative value skips it.
                if (lSleepTime > 0)
                    BasicFunctions.Sleep(lSleepTime);

                bool bInProgress = DataTypeFunctions.gbCBool(dorrador.Sys.Email.FolderFunctions.gsGetMailFolderProperty(oClientInfo, lFolderID, "SyncFolderInProgress"));

                QueryParams oParams = new QueryParams();
                oParams.AddParamDateTime("Now", DateTime.Now);
                oParams.AddParamLong("FolderID", lFolderID);

                // Stamped before the checks below, so even a folder that is skipped or that fails
                // moves to the back of the queue.
                DataMethods2.glDBUpdatePQ(oClientInfo, "tdMailFolders", "LastTimerTick=@Now", "MailFolderID=@FolderID", oParams);
                // A folder still marked in progress ends the whole run unless its
                // SyncFolderStartTime is a valid date older than lSynchronTime minutes. In that
                // case the flag is reset to 0 and the sync goes on.
                if (bInProgress)
                {
                    DateTime dtAutoSynchronStart = DataTypeFunctions.gdtCDate(dorrador.Sys.Email.FolderFunctions.gsGetMailFolderProperty(oClientInfo, lFolderID, "SyncFolderStartTime"));

                    if (DataTypeFunctions.gbDate(dtAutoSynchronStart))
                    {
                        if (dtAutoSynchronStart.AddMinutes(lSynchronTime) > DateTime.Now)
                            return;
                        else
                            dorrador.Sys.Email.FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "SyncFolderInProgress", "0");
                    }
                    else
                        return;
                }

                if (bDebug)
                    oClientInfo.LogSysEvent("Timerlog: FolderID=" + lFolderID.ToString());

                try
                {
                    bool bAutoSynchronProcess = dorrador.Sys.Email.FolderFunctions.gbGetMailFolderProperty(oClientInfo, lFolderID, "AutoSynchronProcess");

                    // Same stale test for the marker row: an old one is deleted and the folder is
                    // processed, a fresh one ends the run. A marker without a start date gets the
                    // current time, so it counts as fresh.
                    if (bAutoSynchronProcess)
                    {
                        DateTime dtAutoSynchronStart = dorrador.Sys.Email.FolderFunctions.gdtGetMailFolderProperty(oClientInfo, lFolderID, "AutoSynchronStart");
                        if (dtAutoSynchronStart == DataTypeFunctions.dtNull)
                        {
                            dtAutoSynchronStart = DateTime.Now;
                            dorrador.Sys.Email.FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "AutoSynchronStart", DataTypeFunctions.gsCStr(dtAutoSynchronStart));
                        }
                        if (dtAutoSynchronStart.AddMinutes(lSynchronTime) <= DateTime.Now)
                        {
                            bAutoSynchronProcess = false;
                            DataMethods2.glDBDelete(oClientInfo, "tdMailFolderProperties", "PropertyName = 'AutoSynchronProcess' and MailFolderID = " + lFolderID);
                        }
                        else
                            return;
                    }

                    if (bDebug)
                        oClientInfo.LogSysEvent("Timerlog: FolderID=" + lFolderID.ToString() + " InProcess=" + bAutoSynchronProcess.ToString());

                    if (!bAutoSynchronProcess)
                    {
                        string sSql = "INSERT INTO tdMailFolderProperties(MailFolderID,PropertyName,PropertyValue) SELECT " + lFolderID.ToString() + ",'AutoSynchronProcess','-1' FROM tdMailFolderProperties WHERE PropertyName='AutoSynchronProcess' AND MailFolderID=" + lFolderID.ToString() + " HAVING COUNT(*)=0";
                        // An inactive marker row is cleared right before the conditional insert, so
                        // the insert only fails while another run holds an active marker.
                        DataMethods2.glDBDelete(oClientInfo, "tdMailFolderProperties", "PropertyName='AutoSynchronProcess' AND PropertyValue<>'-1' AND MailFolderID=" + lFolderID.ToString());
                        // The insert's HAVING COUNT(*)=0 adds a row only when no marker exists; a
                        // nonzero result is taken to mean this run now holds the lock. Otherwise
                        // the loop moves on to the next folder.
                        if (DataMethods2.glDBExecute(oClientInfo, sSql) != 0)
                        {
                            int lValue = dorrador.Sys.Email.FolderFunctions.glGetMailFolderProperty(oClientInfo, lFolderID, "FailureCount");

                            bool bAllowSync;

                            // Backoff: after n failures with n of 2 or more, the sync waits 10 +
                            // 5·n² minutes after FailureDate. n=2 gives 30 minutes and n=4 gives
                            // 90; with fewer than 2 failures it syncs at once.
                            if (lValue >= 2)
                            {
                                DateTime dtFailureDate = dorrador.Sys.Email.FolderFunctions.gdtGetMailFolderProperty(oClientInfo, lFolderID, "FailureDate");
                                bAllowSync = dtFailureDate.AddMinutes(10 + 5 * lValue * lValue) < DateTime.Now;
                            }
                            else
                                bAllowSync = true;

                            if (bAllowSync)
                            {
                                dorrador.Sys.Email.FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "AutoSynchronStart", DataTypeFunctions.gsCStr(DateTime.Now));

                                int lMaxCount = Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "AutoSynchron_MaxErrorCount", 10);

                                // Past AutoSynchron_MaxErrorCount failures (default 10), auto-sync
                                // is switched off and AutoSynchronReset is set, but this pass
                                // still syncs the folder.
                                if (lValue > lMaxCount)// nach bis zu 10 failed syncs abschalten
                                {
                                    FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "AutoSynchron", "0");
                                    FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "AutoSynchronReset", "-1");
                                }

                                // The AutoSynchronDelete flag is passed through unchanged to
                                // whichever sync routine runs below.
                                bool bValue = FolderFunctions.gbGetMailFolderProperty(oClientInfo, lFolderID, "AutoSynchronDelete");

                                // Set in the session cache before each mail call.
                                oClientInfo.oSessionCache.gbSetValue("EMail", "LoadInfo", "AllowSystemUser", -1);

                                string sType = FolderFunctions.gsGetFolderTypeName(oClientInfo, lFolderID);

                                // Chosen by the type name's prefix: IMAP and EWS folders go to
                                // ImapTools, all other types to MailTools.gbGetMails.
                                if (sType.StartsWith("mfIMAP") || sType.StartsWith("mfEWS"))
                                    ImapTools.gbStartSyncFolderMails(oClientInfo, lFolderID, bValue, false, true);
                                else
                                    MailTools.gbGetMails(oClientInfo, lFolderID, bValue);
                            }
                            else
                            {
                                // The backoff has not run out, so the marker inserted above is
                                // removed again and the folder is not left locked.
                                DataMethods2.glDBDelete(oClientInfo, "tdMailFolderProperties", "PropertyName='AutoSynchronProcess' and MailFolderID=" + lFolderID.ToString());
                            }
                        }
                    }
                }
                catch (System.Exception exp)
                {
                    // Any error in this folder's processing deletes its marker so it is not locked
                    // until lSynchronTime passes. The loop then goes on with the next folder.
                    if (bDebug)
                        oClientInfo.LogSysEvent("Timerlog: Error:" + exp.Message);

                    DataMethods2.glDBDelete(oClientInfo, "tdMailFolderProperties", "PropertyName = 'AutoSynchronProcess' and MailFolderID = " + lFolderID);
                }
            }
            return;
        }
        /// <summary>
        /// Empty; sMsg stays as passed in.
        /// </summary>
        public void OnInfo(dorrador.Sys.Data.ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref string sMsg)
        {

        }
    }
}
