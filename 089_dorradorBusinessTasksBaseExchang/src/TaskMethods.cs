/*
 * Keeps local task records and an Exchange tasks folder in step in both directions.
 * gSyncLocalItems selects local tasks changed since their last sync, or recent unsynced ones, and
 * gSyncLocalItem creates or overwrites each one's Exchange copy and records the link in
 * TdExchangeRecordItems. gSyncRemoteItems pages through folder changes from a SyncState stored on
 * the connection row, then deletes or saves local tasks through gbDeleteRemoteTaskInLocal and
 * glSaveRemoteTaskToLocal. Local deletions are queued by gbMarkForDeleting in
 * TdExchangePendingDeletes and applied remotely by gDeleteLocalPendingItems. Delete notifications
 * for queued items are skipped on the remote pass. All members share the connection context stored
 * by the constructor.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using dorrador.BusinessTasks.Base.General;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using Microsoft.Exchange.WebServices.Data;
using static dorrador.Sys.Data.PublicEnums;
using Task = Microsoft.Exchange.WebServices.Data.Task;



namespace dorrador.BusinessTasks.Base.ExchangeConnector
{
   /// <summary>
   /// Task-specific sync for one Exchange connection; the connection fields it reads (moClientInfo,
   /// mlConnectionID, moExchangeService, oFolder and so on) come from SyncMethods and are filled in
   /// by the constructor.
   /// </summary>
   public class TaskMethods : SyncMethods
    {
        /// <summary>
        /// Only stores the connection context; no Exchange call is made here beyond what
        /// goGetConnectionFolder does to resolve sExchangeFolderID into moFolder.
        /// </summary>
        public TaskMethods(ClientInfo oClientInfo,  string msOwner,  bool bLogInfo,ExchangeService oExchangeService, string sExchangeFolderID, int lConnectionID, ExchangeVersion oEWSVersion)
        {
            moClientInfo = oClientInfo;
            mbLogInfo = bLogInfo;
            this.msOwner = msOwner;
            moExchangeService = oExchangeService;
            mlConnectionID = lConnectionID;
            moEWSVersion = oEWSVersion;
            mlFolder = WellKnownFolderName.Tasks;
            moFolder = goGetConnectionFolder(oClientInfo, sExchangeFolderID);
        }

        public override void gSyncLocalItems()
        {
            try
            {
                // Only the owner's own tasks are pushed, and tasks that carry a ResourcePlanningID
                // are left out.
                string sWhere = "ResourcePlanningID IS NULL AND UserName=" + msOwner.gs2Sql();
                // eri.LastSyncDate is the per-item link timestamp, not the connection's. A task
                // with no link row gets NULL through the left join, so the first two comparisons
                // fail and it qualifies only when TaskDate lies within the last month; for example
                // a task dated 20 days ago is pushed, one dated 40 days ago is not.
                sWhere = DataTools.gsClauseAnd(sWhere, "(CreationDate>=eri.LastSyncDate  OR ChangeDate>=eri.LastSyncDate"
                                                     + " OR (eri.LastSyncDate IS NULL AND TaskDate>DATEADD(m,-1,getdate())))");
                // The left join keeps tasks that have no link row for this connection yet, so
                // first-time pushes are found too.
                Recordset rsTask = DataMethods.grsGetDBRecordset(moClientInfo, "TaskID",
                                                                    " tsTasks t"
                                                                    + "  LEFT JOIN TdExchangeRecordItems eri ON"
                                                                    + "     t.TaskID=eri.RecordID AND eri.ExchangeConnectionID=" + mlConnectionID
                                                                    + "    AND eri.EntityID=6600"
                                                                    , sWhere);
                while (!rsTask.EOF)
                {
                    // Each task is handled on its own; gSyncLocalItem only lets a 401 escape, so
                    // one bad task does not stop the rest.
                    gSyncLocalItem(moClientInfo, mlConnectionID, msOwner, moExchangeService, oFolder, rsTask["TaskID"].lValue);
                    rsTask.MoveNext();
                }

                // The connection's LastSyncDate is stamped only when the loop finishes, which
                // means no 401 was rethrown from a single item.
                DataMethods2.glDBUpdate(moClientInfo, "TdExchangeConnections", "LastSyncDate=" + DateTime.Now.gsDateTime2Sql()
                    , "ExchangeConnectionID=" + mlConnectionID);
            }
            catch(Exception oException)
            {
                // A 401 from Exchange, rethrown by gSyncLocalItem, sets this connection to
                // InActive=-1; LastSyncDate is then not stamped because the update above was
                // skipped.
                if (oException.InnerException is System.Net.WebException)
                {
                    System.Net.WebException oWebException = (System.Net.WebException)oException.InnerException;
                    if (oWebException.Response is System.Net.HttpWebResponse)
                    {
                        System.Net.HttpStatusCode oStatusCode = ((System.Net.HttpWebResponse)oWebException.Response).StatusCode;

                        if (oStatusCode == System.Net.HttpStatusCode.Unauthorized)
                        {
                            DataMethods2.glDBUpdate(moClientInfo, "tdExchangeConnections", "InActive=-1", "ExchangeConnectionID=" + mlConnectionID);
                        }

                    }

                }

                // Errors are only logged when mbLogInfo is set; otherwise they are dropped
                // silently.
                if(mbLogInfo) moClientInfo.LogSysEvent("Exchange Task gSyncLocalItems: ConnectionID:" + mlConnectionID + " / " + oException.Message + " StackTrace: " + oException.StackTrace);
            }
        }

        /// <summary>
        /// Pushes one local task to Exchange. If the task is linked and the linked item is still
        /// found, that item is loaded and either left alone (remote newer) or overwritten field by
        /// field. With no link, or a link whose item is gone, a new item is saved in the folder and
        /// linked.
        /// </summary>
        private void gSyncLocalItem(ClientInfo oClientInfo, int lConnectionID, string sCreatorName, ExchangeService oExchangeService, FolderId oTaskFolderID, int lTaskID)
        {
            try
            {
                Recordset rsTask = DataMethods.grsGetDBRecordset(oClientInfo,
                                                                "ExchangeItemID,TaskID,TaskDesc,cast(TaskText as nvarchar(max)) as TaskText,TaskDueDate,TaskDate,TaskDone," + StringFunctions.vbCrLf()
                                                              + "ReminderDate,TaskLocation,Importance,TaskCycle,t.IsPrivate,TaskState,PercentComplete,t.CreationDate,t.ChangeDate",
                                                                " tsTasks t"
                                                              + "  LEFT JOIN TdExchangeRecordItems eri ON"
                                                              + "     t.TaskID=eri.RecordID AND eri.ExchangeConnectionID=" + lConnectionID
                                                              + "    AND eri.EntityID=6600"
                                                              , " TaskID=" + lTaskID);

                while (!rsTask.EOF)
                {
                    Task oExchangeTask = null;
                    bool bAdd = false;

                    // falls schon ein Eintrag in TdExchangeRecordItems existiert, then mache Update
                    if (rsTask["ExchangeItemID"].sValue.Length > 0)
                    {

                        // Looks the linked item up by its id inside the task folder; the view
                        // allows up to 10 results but only the first is used.
                        SearchFilter filter = new SearchFilter.IsEqualTo(ItemSchema.Id, rsTask["ExchangeItemID"].sValue);
                        FindItemsResults<Item> results = oExchangeService.FindItems(oTaskFolderID, filter, new ItemView(10));
                        // If nothing is found, for example the item was removed or moved remotely,
                        // oExchangeTask stays null and a new item is created below; its new id
                        // then replaces the stored link.
                        if (results.TotalCount > 0)
                        {

                            oExchangeTask = (Task)results.Items[0];
                            oExchangeTask.Load();

                            // The remote side wins when it was modified after the local
                            // ChangeDate: with local 10:00 and remote 10:05 nothing is pushed and
                            // only the link's sync timestamp is set to now, leaving the change for
                            // the remote-to-local pass.
                            if (rsTask["ChangeDate"].dtValue < oExchangeTask.LastModifiedTime)
                            {
                                ExchangeMethods.gUpdateExchangeItem(oClientInfo, lConnectionID, wfEnumEntities.Tasks, lTaskID, oExchangeTask.Id.UniqueId, System.DateTime.Now);
                                // MoveNext must come before continue, because continue skips the
                                // MoveNext at the end of the loop body and the loop would never
                                // advance.
                                rsTask.MoveNext();
                                continue;
                            }
                        }

                    }
                    if (oExchangeTask == null)
                    {
                        oExchangeTask = new Task(oExchangeService);
                        bAdd = true;
                    }

                    DateTime dtTaskDate = rsTask["TaskDate"].dtValue;
                    DateTime dtTaskDueDate = rsTask["TaskDueDate"].dtValue;


                    oExchangeTask.StartDate = dtTaskDate;
                    oExchangeTask.DueDate = dtTaskDueDate;

                    oExchangeTask.Subject = rsTask["TaskDesc"].sValue;
                    oExchangeTask.Body = new Microsoft.Exchange.WebServices.Data.MessageBody();
                    oExchangeTask.Body.Text = rsTask["TaskText"].sValue;
                    oExchangeTask.Body.BodyType = BodyType.Text;

                    oExchangeTask.PercentComplete = (double)rsTask["PercentComplete"].cValue;
                    // TaskState 0, 1 and 2 map to NotStarted, InProgress and Completed; any other
                    // value leaves Status as it was on the loaded or newly created item.
                    switch (rsTask["TaskState"].lValue)
                    {
                        case 0:
                            oExchangeTask.Status = Microsoft.Exchange.WebServices.Data.TaskStatus.NotStarted;
                            break;
                        case 1:
                            oExchangeTask.Status = Microsoft.Exchange.WebServices.Data.TaskStatus.InProgress;
                            break;
                        case 2:
                            oExchangeTask.Status = Microsoft.Exchange.WebServices.Data.TaskStatus.Completed;
                            break;
                    }

                    // The done flag overrides TaskState, so a done task is sent as Completed even
                    // when its state is 0 or 1.
                    if (rsTask["TaskDone"].bValue) oExchangeTask.Status = Microsoft.Exchange.WebServices.Data.TaskStatus.Completed;
                    
                    // 1 is Low and 2 is High; every other value, including 0, becomes Normal,
                    // matching the reverse mapping in glSaveRemoteTaskToLocal.
                    switch(rsTask["Importance"].lValue)
                    {
                        case 1:
                            oExchangeTask.Importance = Importance.Low;
                            break;
                        case 2:
                            oExchangeTask.Importance = Importance.High;
                            break;
                        default:
                            oExchangeTask.Importance = Importance.Normal;
                            break;
                    }

                    // Private tasks are sent with Private sensitivity, all others with Normal.
                    if(rsTask["IsPrivate"].bValue)  oExchangeTask.Sensitivity = Sensitivity.Private;
                    else oExchangeTask.Sensitivity = Sensitivity.Normal;
                    
                    // A reminder is only set when the column has a value and it is no more than
                    // two days in the past; a reminder three days old is skipped, and in that case
                    // a reminder already on the remote item is not cleared.
                    if (rsTask["ReminderDate"].sValue.Length > 0 && rsTask["ReminderDate"].dtValue >= System.DateTime.Now.AddDays(-2))
                    {
                        oExchangeTask.ReminderDueBy = rsTask["ReminderDate"].dtValue; ;
                        oExchangeTask.IsReminderSet = true;
                    }

                    // Only a new item needs linking here; an updated item keeps its existing link
                    // row and id.
                    if(bAdd) 
                    {
                        // Save assigns the Exchange id, which the next line stores as the link.
                        oExchangeTask.Save(oTaskFolderID);
                        ExchangeMethods.gUpdateExchangeItem(oClientInfo, lConnectionID, wfEnumEntities.Tasks, lTaskID, oExchangeTask.Id.UniqueId, System.DateTime.Now);
                       
                    }
                    else  oExchangeTask.Update(ConflictResolutionMode.AlwaysOverwrite);


                    rsTask.MoveNext();
                }
            }
            catch(Exception oException)
            {
                // Unauthorized is rethrown so gSyncLocalItems can deactivate the connection; any
                // other error is logged and the remaining steps for this task are abandoned.
                if (oException.InnerException is System.Net.WebException)
                {
                    System.Net.WebException oWebException = (System.Net.WebException)oException.InnerException;
                    if (oWebException.Response is System.Net.HttpWebResponse)
                    {
                        System.Net.HttpStatusCode oStatusCode = ((System.Net.HttpWebResponse)oWebException.Response).StatusCode;
                        if (oStatusCode == System.Net.HttpStatusCode.Unauthorized)
                        {
                            throw;
                        }
                    }
                }

                if (mbLogInfo) oClientInfo.LogSysEvent("Exchange Task gSyncLocalItems: ConnectionID:" + lConnectionID + " / " + oException.Message + " StackTrace: " + oException.StackTrace);
            }
        }

        /// <summary>
        /// Pulls Exchange-side changes into local tasks. The connection row's SyncState is the
        /// cursor: each page of up to 10 changes is applied and the next state is stored only if no
        /// error was recorded, so a failed page is fetched again on the next run.
        /// </summary>
        public override void gSyncRemoteItems()
        {
            bool bMoreChangesAvailable = false;

            try
            {

                // Without a resolved folder nothing is synced.
                if (oFolder != null)
                {
                    string sWhere = "ExchangeConnectionID=" + mlConnectionID;
                    string sSyncState = DataMethods.gsGetDBValue(moClientInfo, "SyncState", "TdExchangeConnections", sWhere);
                    // An empty SyncState means this is the first remote pass for the connection.
                    // When TransferPreviousItems is false, the folder is paged through with ids
                    // only and the results are thrown away, just to reach a state at the current
                    // point, so items already in the folder are never imported. When it is true,
                    // the empty state is kept and the loop below receives every existing item as a
                    // new one.
                    if (sSyncState.bIsNullOrEmpty())
                    {
                        bool bTransferAll = DataMethods.gbGetDBValue(moClientInfo, "TransferPreviousItems", "TdExchangeConnections", sWhere);

                        if (!bTransferAll)
                        {
                            
                            // only those items, which exists now in remote folder
                            do
                            {
                                // A null ignore list and a page size of 10; only SyncState and
                                // MoreChangesAvailable are used from each page.
                                ChangeCollection<ItemChange> allItemChanges = moExchangeService.SyncFolderItems(oFolder, PropertySet.IdOnly, null, 10, SyncFolderItemsScope.NormalItems, sSyncState);

                                sSyncState = allItemChanges.SyncState;
                                bMoreChangesAvailable = allItemChanges.MoreChangesAvailable;
                            }
                            while (bMoreChangesAvailable);

                            // Stored so the main loop, which re-reads the state from the database,
                            // starts from it.
                            DataMethods2.glDBUpdate(moClientInfo, "TdExchangeConnections", "SyncState=" + sSyncState.gsStr2Sql(), sWhere);
                        }
                    }


                    // take all remaining Change
                    // use new SyncState to get the remaining items
                    bMoreChangesAvailable = false;

                    // Each pass reads the stored state, fetches one page, applies it and, on
                    // success, writes the next state before asking whether more pages exist.
                    do
                    {
                        // Read from the database on every pass because the stored state is what
                        // each successful pass advances.
                        sSyncState = DataMethods.gsGetDBValue(moClientInfo, "SyncState", "TdExchangeConnections", sWhere);

                        // 1. Now sync the Task Items
                        PropertySet psNew = new PropertySet(Microsoft.Exchange.WebServices.Data.BasePropertySet.IdOnly, new PropertyDefinitionBase[]{
				                ItemSchema.DateTimeCreated, ItemSchema.LastModifiedTime});

                        // Fetches ids plus creation and modification times only; the full
                        // properties are loaded in one batch further down.
                        ChangeCollection<ItemChange> allItemChanges = moExchangeService.SyncFolderItems(oFolder, psNew, null, 10, SyncFolderItemsScope.NormalItems, sSyncState);

                        string sNextSyncState = allItemChanges.SyncState;

                        // An empty page still stores its new state below.
                        if (allItemChanges.Count == 0)
                        {
                            //No changes.
                        }
                        else
                        {
                            

                            List<Item> _taskItems = new List<Item>();

                            // toBeDeleted holds remote deletions of items queued in
                            // TdExchangePendingDeletes, whose local task is already handled;
                            // toBeIgnored holds changed items that are not tasks. Both are skipped
                            // in the second pass.
                            HashSet<string> toBeDeleted = new HashSet<string>();
                            HashSet<string> toBeIgnored = new HashSet<string>();


                            foreach (ItemChange ic in allItemChanges)
                            {
                                // Get the Task item.
                                if (ic.ChangeType == ChangeType.Delete)
                                {
                                    // The id is compared with a case-sensitive collation because
                                    // Exchange ids can differ only by letter case.
                                    if (DataMethods.gbDBExists(moClientInfo, "PendingDeleteItemID", "TdExchangePendingDeletes", "DeletedExchangeItemID=" + ic.ItemId.UniqueId.gsStr2Sql() + " COLLATE Latin1_General_CS_AS "
                                                                           + " AND Entity='Task' AND ExchangeConnectionID=" + mlConnectionID ))
                                        toBeDeleted.Add(ic.ItemId.UniqueId);

                                    continue;
                                }
                                else
                                {
                                    if (ic.Item != null)
                                    {
                                        Task tsk;

                                        // The exact-type check also excludes subclasses of Task;
                                        // such items are logged and skipped.
                                        if (ic.Item.GetType() == typeof(Task))
                                        {
                                            tsk = (Task)ic.Item;
                                        }
                                        else
                                        {
                                            toBeIgnored.Add(ic.ItemId.UniqueId);
                                            if (mbLogInfo) moClientInfo.LogSysEvent("nicht von Task-Type : " + ic.Item.GetType().ToString());
                                            continue;
                                        }
                                        // Collected so their properties can be fetched in a single
                                        // request rather than one call per item.
                                        _taskItems.Add(ic.Item);
                                    }

                                }

                            }

                            // The batch load is skipped when the page held only deletions or
                            // non-task items.
                            if (_taskItems.Count > 0)
                            {
                                psNew = new PropertySet(BasePropertySet.FirstClassProperties, new PropertyDefinitionBase[]{ ItemSchema.Subject});

                                // TextBody is only requested for versions other than Exchange 2007
                                // SP1 and the three 2010 levels listed; for those the body is read
                                // without it.
                                if (moEWSVersion != Microsoft.Exchange.WebServices.Data.ExchangeVersion.Exchange2007_SP1 &&
                                    moEWSVersion != Microsoft.Exchange.WebServices.Data.ExchangeVersion.Exchange2010 &&
                                    moEWSVersion != Microsoft.Exchange.WebServices.Data.ExchangeVersion.Exchange2010_SP1 &&
                                    moEWSVersion != Microsoft.Exchange.WebServices.Data.ExchangeVersion.Exchange2010_SP2)
                                {
                                    psNew.Add(ItemSchema.TextBody);
                                }

                                // Gebe gewünschten Task Items vor
                                moExchangeService.LoadPropertiesForItems(_taskItems, psNew);
                            }
                            // Second pass applies the changes in the order Exchange returned them.
                            foreach (ItemChange ic in allItemChanges)
                            {
                                if (toBeIgnored.Contains(ic.ItemId.UniqueId)) continue;

                                if (toBeDeleted.Contains(ic.ItemId.UniqueId)) continue;

                                // Get the Task item.
                                if (ic.ChangeType == ChangeType.Delete)
                                {
                                    // The result is not checked; a deletion that finds no linked
                                    // task counts as done.
                                    gbDeleteRemoteTaskInLocal(moClientInfo, mlConnectionID, ic.ItemId.UniqueId);
                                }

                                else
                                {
                                    if (ic.Item != null)
                                    {
                                        // The cast holds because every non-Task item was put in
                                        // toBeIgnored in the first pass.
                                        glSaveRemoteTaskToLocal(moClientInfo, mlConnectionID, msOwner, (Microsoft.Exchange.WebServices.Data.Task)ic.Item);
                                    }
                                }
                            }
                        }

                        // Any error recorded during the page, for example by
                        // glSaveRemoteTaskToLocal, keeps the old state: if the 7th of 10 changes
                        // fails, all 10 are fetched again next run. The errors are logged, cleared
                        // and the loop stops.
                        if (moClientInfo.oErrors.sErrText().Length == 0) DataMethods2.glDBUpdate(moClientInfo, "TdExchangeConnections", "SyncState=" + sNextSyncState.gsStr2Sql(), sWhere);
                        else
                        {
                            if (mbLogInfo) moClientInfo.LogSysEvent("SyncRemoteItems: " + moClientInfo.oErrors.sErrText());
                            moClientInfo.oErrors.bClear();
                            break;
                        }

                        // Continue only while Exchange reports more changes after this page.
                        bMoreChangesAvailable = allItemChanges.MoreChangesAvailable;

                    }// repeat process pushing the sync state
                    while (bMoreChangesAvailable);
                }
            }
             catch(Exception oException) {
                 // Errors from Exchange or the database end the whole pass; only the logging
                 // depends on mbLogInfo.
                 if(mbLogInfo) moClientInfo.LogSysEvent("gSyncRemoteItems Task ConnectionID:" + mlConnectionID  +" / "+ oException.Message +" StackTrace:" + oException.StackTrace);
                 }
          }

        /// <summary>
        /// Turns a stored folder id into a FolderId. An empty string gives the well-known Tasks
        /// folder, an id the constructor rejects gives null, and a null argument throws at the
        /// Length check.
        /// </summary>
        public FolderId goGetConnectionTaskFolder(ClientInfo oClientInfo, ExchangeService oExchangeService, string sCalendarExchangeFolderID)
        {
            FolderId oFolder = null;
            if (sCalendarExchangeFolderID.Length > 0)
            {
                try { oFolder = new FolderId(sCalendarExchangeFolderID); }
                catch { oFolder = null; }
            }
            else oFolder = new FolderId(WellKnownFolderName.Tasks);


            
            return oFolder;
        }
        

        /// <summary>
        /// Deletes the local task linked to a removed Exchange item. Returns true when no linked
        /// task exists, false when the task cannot be loaded, otherwise the result of gbDel.
        /// </summary>
        public static bool gbDeleteRemoteTaskInLocal(ClientInfo oClientInfo, int lConnectionID, string sItemID)
        {
            // The item id is matched case-sensitively; a result that is not positive is treated as
            // no linked task.
            int lTaskID = DataMethods.glGetDBValue(oClientInfo, "TaskID", "tsTasks t "
                                                                        + " LEFT JOIN TdExchangeRecordItems eri ON"
                                                                        + "  t.TaskID=eri.RecordID AND eri.ExchangeConnectionID=" + lConnectionID + " AND eri.EntityID=" + 6600
                                                                        , "ExchangeItemID=" + sItemID.gsStr2Sql() + "  COLLATE Latin1_General_CS_AS ");


            if (lTaskID > 0)
            {
                General.Task oTask = new General.Task();
                if(oTask.gbLoad(oClientInfo, lTaskID))  return oTask.gbDel();
                else return false;
            }

            return true;
        }
        


        /// <summary>
        /// Resolves the local task linked to the Exchange item, then saves through the overload
        /// below; a missing link leads to an insert there.
        /// </summary>
        public int glSaveRemoteTaskToLocal(ClientInfo oClientInfo, int lConnectionID, string sCreatorName, Task oExchangeTask)
        {
            
           
            int lTaskID = DataMethods.glGetDBValue(oClientInfo, "TaskID",
                                                              "tsTasks t" 
                                                            + " LEFT JOIN TdExchangeRecordItems eri ON"
                                                            + " t.TaskID=eri.RecordID AND eri.ExchangeConnectionID=" + lConnectionID + " AND eri.EntityID=" + 6600
                                                          , "ExchangeItemID="   + oExchangeTask.Id.UniqueId.gs2Sql()  + " COLLATE Latin1_General_CS_AS ");

    
            return glSaveRemoteTaskToLocal(oClientInfo, lConnectionID, sCreatorName, lTaskID, oExchangeTask);
        }




         
        /// <summary>
        /// Copies one Exchange task into a local task, inserting when lTaskID is 0 or cannot be
        /// loaded, and returns the local id. Exceptions are added to oClientInfo.oErrors, which
        /// gSyncRemoteItems checks before advancing its SyncState.
        /// </summary>
        public int glSaveRemoteTaskToLocal(ClientInfo oClientInfo, int lConnectionID, string sCreatorName, int lTaskID, Task oExchangeTask)
        {
            try
            {
                // Taken before the save so the link's sync time is not later than the local change
                // the save makes.
                System.DateTime dtSavedMaxChangeCountDate = System.DateTime.Now;

                General.Task oTask = new General.Task();
                // Starts a blank record; it is replaced by the stored one when lTaskID loads.
                oTask.gbNew(oClientInfo);

               
                if (lTaskID > 0)
                {
                    if(oTask.gbLoad(oClientInfo, lTaskID))
                    {
                        // The local side wins when its ChangeDate is at or after the remote
                        // modification: local 10:05 against remote 10:00 returns the id with
                        // nothing written. A task without ChangeDate reads as year 1 and is always
                        // overwritten.
                        if (oTask.oMember.get_dtProp("ChangeDate", new DateTime(0)) >= oExchangeTask.LastModifiedTime) return lTaskID;
                    }
                    else 
                        lTaskID = 0;
                }

                // Owner and source connection are written only on insert, so gbDeleteAllLocalTasks
                // can later find every task imported by this connection.
                if (lTaskID == 0)
                {
                    oTask.oMember.set_Prop("ImportedFromExchangeConnectionID", lConnectionID);
                    oTask.oMember.set_Prop("UserName", sCreatorName);
                    oTask.oMember.set_Prop("CreatorName", sCreatorName);
                }

                // WaitingOnOthers and Deferred fold into state 0, so when pushed back they appear
                // as NotStarted; any other status leaves TaskState unchanged.
                switch (oExchangeTask.Status)
                {
                    case Microsoft.Exchange.WebServices.Data.TaskStatus.NotStarted:
                    case Microsoft.Exchange.WebServices.Data.TaskStatus.WaitingOnOthers:
                    case Microsoft.Exchange.WebServices.Data.TaskStatus.Deferred:
                        oTask.oMember.set_Prop("TaskState", 0);
                        break;
                    case Microsoft.Exchange.WebServices.Data.TaskStatus.InProgress:
                        oTask.oMember.set_Prop("TaskState", 1);
                        break;
                    case Microsoft.Exchange.WebServices.Data.TaskStatus.Completed:
                        oTask.oMember.set_Prop("TaskState", 2);
                        break;
                }

                oTask.oMember.set_Prop("TaskDesc", oExchangeTask.Subject);
                oTask.oMember.set_Prop("PercentComplete", oExchangeTask.PercentComplete);
                
                oTask.oMember.set_Prop("TaskText", ExchangeMethods.msGetBodyText(oExchangeTask));

                // High is 2, Low is 1 and anything else 0, which gSyncLocalItem maps back to
                // Normal.
                switch (oExchangeTask.Importance)
                {
                    case Microsoft.Exchange.WebServices.Data.Importance.High:
                        oTask.oMember.set_Prop("Importance", 2);
                        break;
                    case Microsoft.Exchange.WebServices.Data.Importance.Low:
                        oTask.oMember.set_Prop("Importance", 1);
                        break;
                    default:
                        oTask.oMember.set_Prop("Importance", 0);
                        break;

                }
                
                if (oExchangeTask.Sensitivity == Microsoft.Exchange.WebServices.Data.Sensitivity.Private) oTask.oMember.set_Prop("IsPrivate", true);
                else oTask.oMember.set_Prop("IsPrivate", false);


                // A missing start or due date is filled with the current time, so the local record
                // always has both.
                if (oExchangeTask.StartDate.HasValue && oExchangeTask.StartDate.HasValue) oTask.oMember.set_Prop("TaskDate", oExchangeTask.StartDate.Value);
                else oTask.oMember.set_Prop("TaskDate", DateTime.Now);

                if (oExchangeTask.DueDate.HasValue && oExchangeTask.DueDate.HasValue) oTask.oMember.set_Prop("TaskDueDate", oExchangeTask.DueDate.Value);
                else oTask.oMember.set_Prop("TaskDueDate", DateTime.Now);

                // The done flag follows the Exchange completion flag in both directions, completed
                // and not completed.
                if (oExchangeTask.IsComplete) oTask.gbSetTaskDone();
                else oTask.gbSetTaskNotDone();



                

                   
                    try
                    {
                        // Remind is stored as reminder time minus due date in minutes; a value not
                        // above 0 becomes 1 and the reminder moves to one minute before due.
                        // Example: due 12:00 and reminder 11:30 gives -30, so Remind 1 and
                        // reminder 11:59; a reminder at 12:30 keeps Remind 30. Failures here are
                        // swallowed so the task is still saved.
                        if (oExchangeTask.IsReminderSet)
                        {
                            oTask.oMember.set_Prop("ReminderDate", oExchangeTask.ReminderDueBy);
                            TimeSpan tsReminder = oTask.oMember.get_dtProp("ReminderDate", new DateTime(0)).Subtract(oTask.oMember.get_dtProp("TaskDueDate", new DateTime(0)));

                            oTask.oMember.set_Prop("Remind", tsReminder.TotalMinutes);
                            if (oTask.oMember.get_lProp("Remind", 0) <= 0)
                            {
                                oTask.oMember.set_Prop("Remind", 1);
                                oTask.oMember.set_Prop("ReminderDate", oTask.oMember.get_dtProp("TaskDueDate", new DateTime(0)).AddMinutes(-1));
                            }

                        }
                    }
                    catch { }

                // The creation date is taken from Exchange, also for tasks that already existed
                // locally.
                oTask.oMember.set_Prop("CreationDate", oExchangeTask.DateTimeCreated);

                
                // New imports get TaskType 0; existing tasks keep their type.
                if (lTaskID == 0) oTask.oMember.set_Prop("TaskType", 0);

                // For repeating tasks a count of 0 or above 100 becomes 100; for example 250 and 0
                // both end as 100, while 5 stays 5.
                if (oTask.oMember.get_lProp("TaskCycle", 0) > 0)
                {
                    if (oTask.oMember.get_lProp("TaskCycleCount", 0) == 0 || oTask.oMember.get_lProp("TaskCycleCount", 0) > 100) oTask.oMember.set_Prop("TaskCycleCount", 100);
                }

                // && binds before ||, so the task is saved when it has no series, or when it has
                // one and its TaskDate is less than a year ahead; a series task dated further out
                // is not saved and the incoming id is returned.
                if (oTask.oMember.get_lProp("TaskSeriesID", 0) == 0 ||
                    oTask.oMember.get_lProp("TaskSeriesID", 0) > 0 && oTask.oMember.get_dtProp("TaskDate", new DateTime(0)) < DateTime.Now.AddYears(1))
                {
                    oTask.oMember.set_Prop("NoChangeDateUpdate", true);
                    // A positive result is the saved record id and counts as success.
                    lTaskID = oTask.glSave(oClientInfo, false, true);

                    // Only a successful save links the local record with the Exchange item, using
                    // the timestamp taken before the save.
                    if (lTaskID > 0)
                    {

                        // Verlinke Backoffice-Item und Exchange-Item
                        ExchangeMethods.gUpdateExchangeItem(oClientInfo, lConnectionID, wfEnumEntities.Tasks, lTaskID, oExchangeTask.Id.UniqueId, dtSavedMaxChangeCountDate);
                    }
                    else
                    {
                        string sError = oClientInfo.oErrors.sErrText();
                    }
                }

                oTask = null;
            }
            catch (Exception oException)
            {
                
                    // Recording the error makes gSyncRemoteItems keep its old SyncState, so this
                    // page is fetched again on the next run.
                    oClientInfo.oErrors.bAdd("Exchange Save Task: " + oException.Message);
                    
                if (mbLogInfo) oClientInfo.LogSysEvent("Exchange Save Task: " + oException.Message + " / " + oException.StackTrace);
            }
            // Returns the id from an early exit, the saved id, or on failure whatever lTaskID held
            // when the error happened.
            return lTaskID;
        }


        /// <summary>
        /// Maps First to Fourth onto 1 to 4; Last and any other value also give 4.
        /// </summary>
        private static int lGetDorradorWeekID(DayOfTheWeekIndex oWeekIndex)
        {
            switch (oWeekIndex)
            {
                case DayOfTheWeekIndex.First:
                    return 1;
                case DayOfTheWeekIndex.Second:
                    return 2;
                case DayOfTheWeekIndex.Third:
                    return 3;
                case DayOfTheWeekIndex.Fourth:
                    return 4;
                case DayOfTheWeekIndex.Last:
                    return 4;
                default:
                    return 4;
            }
        }


        /// <summary>
        /// Deletes every local task imported by the connection and clears both the connection's
        /// LastSyncDate and SyncState, so the next remote pass starts again from an empty state. A
        /// connection id that is not positive does nothing and returns true; an exception records
        /// an error and returns false.
        /// </summary>
        public static bool gbDeleteAllLocalTasks(ClientInfo oClientInfo, int lExchangeConnectionID)
        {
            if (lExchangeConnectionID > 0)
            {
                try
                {
                    Recordset rsTask = DataMethods.grsGetDBRecordset(oClientInfo, "TaskID", "tsTasks", "ImportedFromExchangeConnectionID=" + lExchangeConnectionID);
                     while (!rsTask.EOF)
                    {
                        General.Task oTask = new General.Task();
                        if (oTask.gbLoad(oClientInfo, rsTask["TaskID"].lValue)) oTask.gbDel();

                        rsTask.MoveNext();
                    }

                    // delete sync state
                    DataMethods2.glDBUpdate(oClientInfo, "TdExchangeConnections", "LastSyncDate=NULL,SyncState=NULL", "ExchangeConnectionID=" + lExchangeConnectionID);
                    // With per-item LastSyncDate cleared, linked local tasks are pushed again only
                    // if their TaskDate falls within the last month.
                    DataMethods2.glDBUpdate(oClientInfo, "TdExchangeRecordItems", "LastSyncDate=NULL", "ExchangeConnectionID=" + lExchangeConnectionID + " AND EntityID=6600");
                }
                catch (Exception oException)
                {
                    oClientInfo.oErrors.bAdd("Fehler beim Löschen der Termine:" + oException.Message);
                    return false;
                }
                
            }

            return true;
        }

       /// <summary>
       /// Queues the Exchange deletion of a local task, with one row per linked item and
       /// connection; the existence check stops the same item id being queued twice for a
       /// connection. New row ids come from glGetNextRecordID for the table.
       /// </summary>
       public static void gbMarkForDeleting(ClientInfo oClientInfo, int lTaskID)
        {
            if (lTaskID > 0)
            {
                Recordset rsTask = DataMethods.grsGetDBRecordset(oClientInfo, "ExchangeItemID,ExchangeConnectionID", "TdExchangeRecordItems", "isNull(ExchangeItemID,'')<>'' AND EntityID=" + 6600 + " AND RecordID=" + lTaskID);
                while (!rsTask.EOF)
                {
                    if (!DataMethods.gbDBExists(oClientInfo, "PendingDeleteItemID", "TdExchangePendingDeletes", "DeletedExchangeItemID=" + rsTask["ExchangeItemID"].sValue.gsStr2Sql() + "  COLLATE Latin1_General_CS_AS "
                        + " AND Entity='Task'  AND ExchangeConnectionID=" + rsTask["ExchangeConnectionID"].lValue))
                    {
                        int lPendingDeleteItemID = dorrador.Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "TdExchangePendingDeletes");

                        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO TdExchangePendingDeletes (PendingDeleteItemID,DeletedExchangeItemID,Entity,ExchangeConnectionID) "
                                        + " VALUES (" + lPendingDeleteItemID + "," + rsTask["ExchangeItemID"].sValue.gsStr2Sql() + ",'Task'," + rsTask["ExchangeConnectionID"].lValue + ")");
                    }

                    rsTask.MoveNext();
                }
            }
        }


       /// <summary>
       /// Works through the queued deletions for this connection; a failure on one row is logged
       /// inside gDeleteLocalPendingItem and the loop goes on.
       /// </summary>
       public override void gDeleteLocalPendingItems()
       {
           try
           {
               Recordset rsPendingDelete = DataMethods.grsGetDBRecordset(moClientInfo, "PendingDeleteItemID,DeletedExchangeItemID",
                   "TdExchangePendingDeletes", "Entity='Task' AND ExchangeConnectionID=" + mlConnectionID);

               while (!rsPendingDelete.EOF)
               {
                   gDeleteLocalPendingItem(moClientInfo, mlConnectionID, moExchangeService, oFolder, rsPendingDelete["PendingDeleteItemID"].lValue, rsPendingDelete["DeletedExchangeItemID"].sValue);

                   rsPendingDelete.MoveNext();
               }
           }

           catch (Exception oException)
           {
               if (mbLogInfo) moClientInfo.LogSysEvent("Exchange Task gDeleteLocalPendingItems:" + oException.Message + " StackTrace: " + oException.StackTrace);
           }
       }

       /// <summary>
       /// Soft-deletes the queued item in the task folder, then removes the queue row. An item that
       /// is already gone still has its row removed, while an exception keeps the row for the next
       /// run.
       /// </summary>
       private void gDeleteLocalPendingItem(ClientInfo oClientInfo, int lConnectionID, ExchangeService oExchangeService, FolderId oTaskFolderID, int lPendingDeleteItemID, string sDeletedExchangeItemID)
       {


           try
           {
               SearchFilter filter = new SearchFilter.IsEqualTo(ItemSchema.Id, sDeletedExchangeItemID);
               FindItemsResults<Item> results = oExchangeService.FindItems(oTaskFolderID, filter, new ItemView(10));
               if (results.TotalCount > 0)
               {
                   Task oExchangeTask = (Task)results.Items[0];
                   oExchangeTask.Load();
                   oExchangeTask.Delete(DeleteMode.SoftDelete);
               }

               DataMethods2.glDBDelete(oClientInfo, "TdExchangePendingDeletes", "PendingDeleteItemID=" + lPendingDeleteItemID + " AND ExchangeConnectionID=" + lConnectionID);
           }
           catch (Exception oException)
           {
               if (mbLogInfo) oClientInfo.LogSysEvent("Exchange Task gDeleteLocalPendingItem:" + oException.Message + " StackTrace: " + oException.StackTrace);
           }
       }

       
   }
}
