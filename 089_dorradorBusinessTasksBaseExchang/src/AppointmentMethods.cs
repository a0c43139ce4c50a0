/*
 * Synchronises the local tasks booked to one resource with an Exchange calendar through EWS, in
 * both directions. Local to Exchange: gSyncLocalItems picks changed tasks inside a day window,
 * gSyncLocalItem creates or overwrites one appointment for each, and mGetRecurrencePattern turns a
 * task series into an EWS recurrence. Exchange to local: gSyncRemoteItems pages through
 * SyncFolderItems and stores the SyncState in tdExchangeConnections after each good page; it sends
 * deletes to gbDeleteRemoteAppointmentInLocal and other changes to glSaveRemoteAppointmentToLocal.
 * Tasks and Exchange IDs are linked through tdExchangeRecordItems. Local deletions are queued in
 * tdExchangePendingDeletes by gbMarkForDeleting; the remote sync skips those IDs, and
 * gDeleteLocalPendingItems later deletes them in Exchange and clears the queue.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Net;
using Microsoft.Exchange.WebServices.Data;
using System.Linq;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Base.General;
using Appointment = Microsoft.Exchange.WebServices.Data.Appointment;

namespace dorrador.BusinessTasks.Base.ExchangeConnector
{
	/// <summary>
	/// Methoden zum Synchronisieren der Termine
	/// </summary>
	public class AppointmentMethods : SyncMethods
	{
		/// <summary>
		/// Resource whose allocations are synced. It filters the local-to-Exchange queries and
		/// becomes the allocated resource of every task newly imported from Exchange.
		/// </summary>
		private Int32 mlResourceID;
		/// <summary>
		/// Copies the connection context into the inherited fields that all sync methods read. The
		/// target folder is resolved last, from sExchangeFolderID, through goGetConnectionFolder.
		/// </summary>
		public AppointmentMethods(ClientInfo oClientInfo, String msOwner, Boolean bLogInfo, ExchangeService oExchangeService,
									String sExchangeFolderID, Int32 lConnectionID, Int32 lResourceID, ExchangeVersion oEWSVersion)
		{
			mlFolder = WellKnownFolderName.Calendar;
			moClientInfo= oClientInfo;
			mbLogInfo = bLogInfo;
			this.msOwner = msOwner;
			moExchangeService = oExchangeService;
			mlResourceID = lResourceID;
			mlConnectionID = lConnectionID;
			moEWSVersion = oEWSVersion;
			moFolder = goGetConnectionFolder(oClientInfo, sExchangeFolderID);
		}
		/// <summary>
		/// Sync. der eigenen Termine zu Exchange
		/// </summary>
		public override void gSyncLocalItems()
		{
			try
			{
				// Only tasks in no local calendar (CalendarID=0) that have a resource planning
				// allocated to this resource are candidates.
				String sFilter = "CalendarID=0 AND t.ResourcePlanningID>0 AND ra.ResourceID=" + mlResourceID;
				// LastDays from the connection, 30 when the column is NULL and 0 when there is no
				// connection row. With 30, only tasks dated after the booking date minus 30 days
				// are pushed.
				Int32 lLastDays = DataMethods.glGetDBValue(moClientInfo, "ISNULL(LastDays,30)", "tdExchangeConnections", "ExchangeConnectionID=" + mlConnectionID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
				DateTime dtLastSyncDate = moClientInfo.oClientProperties.dtBookingDate.Date.AddDays(-lLastDays);
				// A task qualifies if its mapping row was never synced, or if it changed
				// (ChangeDate, else CreationDate) on or after that row's LastSyncDate; a task with
				// no mapping row at all has a NULL eri.LastSyncDate and qualifies.
				sFilter += " AND (eri.LastSyncDate IS NULL OR (eri.LastSyncDate IS NOT NULL AND ISNULL(ChangeDate,CreationDate)>=eri.LastSyncDate))";
				sFilter += " AND TaskDate>" + dtLastSyncDate.gs2Sql();
				// DISTINCT because the allocation join can return one row per allocation of the
				// same task.
				Recordset rsTasks = DataMethods.grsGetDBRecordset(moClientInfo, "DISTINCT TaskID",
					" tsTasks t " +
					" LEFT JOIN tdResourceAllocation ra ON ra.AllocationPlanID=t.ResourcePlanningID" +
					" INNER JOIN tdResources r ON ra.ResourceID=r.ResourceID " +
					" LEFT JOIN tdExchangeRecordItems eri ON " +
					"     t.TaskID=eri.RecordID AND eri.ExchangeConnectionID=" + mlConnectionID +
					"    AND eri.EntityID=" + (Int32)wfEnumEntities.Tasks, sFilter, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
				// Each task is synced on its own. gSyncLocalItem logs and swallows its own errors
				// except HTTP 401, which it rethrows so that the catch below can deactivate the
				// connection.
				while (!rsTasks.EOF)
				{
					gSyncLocalItem(moClientInfo, mlConnectionID, msOwner, mlResourceID, moExchangeService, oFolder, rsTasks["TaskID"].lValue);
					rsTasks.MoveNext();
				}
				// The connection's LastSyncDate is stamped only when the whole loop ran without an
				// exception escaping.
				DataMethods2.glDBUpdate(moClientInfo,"tdExchangeConnections", "LastSyncDate=" + DataTools.gsDateTime2Sql(DateTime.Now), "ExchangeConnectionID=" + mlConnectionID);
			}
			catch (Exception e)
			{
				// A 401 Unauthorized from EWS arrives as a WebException inside the thrown
				// exception; it marks the connection InActive=-1. Every other error is only
				// logged, and the connection's LastSyncDate stays unchanged.
				if (e.InnerException is WebException)
				{
					WebException oWebException = (WebException)e.InnerException;
					if (oWebException.Response is HttpWebResponse)
					{
						HttpStatusCode oHttpStatusCode = ((HttpWebResponse)(oWebException.Response)).StatusCode;
						if (oHttpStatusCode == HttpStatusCode.Unauthorized)
						{
							DataMethods2.glDBUpdate(moClientInfo, "tdExchangeConnections", "InActive=-1", "ExchangeConnectionID=" + mlConnectionID);
						}
					}
				}
				if (LogInfo)
					moClientInfo.LogSysEvent("Exchange Appointment gSyncLocalItems: ConnectionID:" + mlConnectionID + " / " + e.Message + " StackTrace: " + e.StackTrace);
			}
		}
		
		/// <summary>
		/// Sync. eine lokale Aufgabe zu Exchange
		/// <param name="oClientInfo"></param>
		/// <param name="lConnectionID">Connection in dorrador</param>
		/// <param name="sCreatorName"></param>
		/// <param name="lResourceID"></param>
		/// <param name="oExchangeService">der ExchangeService</param>
		/// <param name="oCalenderFolderID">Kalender im Postfach</param>
		/// <param name="lTaskID">Termin</param>
		/// </summary>
		private void gSyncLocalItem(ClientInfo oClientInfo, Int32 lConnectionID, String sCreatorName,
									Int32 lResourceID,
									ExchangeService oExchangeService, FolderId oCalenderFolderID, Int32 lTaskID)
		{
			try
			{
				// Same candidate rules as the caller, narrowed to one TaskID. The series condition
				// only lets through tasks outside a series or tasks with a cycle, i.e. series
				// masters.
				String sFilter = "CalendarID=0 AND t.ResourcePlanningID>0" +
								" AND TaskID=" + lTaskID + " AND ra.ResourceID=" + lResourceID;
				/* Folgetermine, die keiner Reihe zugeordnet sind, nicht bearbeiten */
				sFilter += " AND (TaskSeriesID IS NULL OR TaskCycle>0)";
				Recordset rsTask = DataMethods.grsGetDBRecordset(oClientInfo,
					"DISTINCT TaskID,TaskDesc, UserName,ChangeDate, TaskDate,isNull(TaskDueDate,TaskDate) as TaskDueDate,TaskTimeFrom,TaskTimeTo,TaskLocation," +
					"Importance,ReminderDate,PlanningAllocationID,ExchangeItemID,IsPrivate,TaskDone,TaskSeriesID,TaskCycle",
					"tsTasks t " +
					" LEFT JOIN tdResourceAllocation ra ON ra.AllocationPlanID=t.ResourcePlanningID" +
					" LEFT JOIN tdExchangeRecordItems eri ON " +
					"     t.TaskID=eri.RecordID AND eri.ExchangeConnectionID=" + lConnectionID +
					"    AND eri.EntityID=" + (Int32)wfEnumEntities.Tasks +
					" INNER JOIN tdResources r ON ra.ResourceID=r.ResourceID",
					sFilter,"","",PublicEnums.wfEnumDataSources.wfDataSourceData);
				// DISTINCT over many columns, PlanningAllocationID among them, can still give
				// several rows for the one task. Each row is handled in turn against the same
				// Exchange ID.
				while (!rsTask.EOF)
				{
					Appointment oAppointment;
					Boolean bNew = false;
					// An empty ExchangeItemID means the task has no mapping yet, so a new
					// appointment is built.
					if (rsTask["ExchangeItemID"].sValue.Length > 0)
					{
						// The stored ID is looked up in the calendar folder. If it is no longer
						// found there, a new appointment is created and the mapping later receives
						// the new ID.
						SearchFilter sfSearchFilter = new SearchFilter.IsEqualTo(ItemSchema.Id, rsTask["ExchangeItemID"].sValue);
						FindItemsResults<Item> findResults =
							  oExchangeService.FindItems(oCalenderFolderID, sfSearchFilter,
							  new ItemView(10));
						if (findResults.TotalCount > 0)
						{
							oAppointment = (Appointment)findResults.Items[0];
							oAppointment.Load();
							// The Exchange copy was modified after the local ChangeDate, so local
							// values are not pushed. Only the mapping is refreshed with the
							// current time, and the task stays out of the candidate filter until
							// it changes locally again.
							if (rsTask["ChangeDate"].dtValue < oAppointment.LastModifiedTime)
							{// keine lokalen Änderungen
								ExchangeMethods.gUpdateExchangeItem(oClientInfo, lConnectionID, wfEnumEntities.Tasks,
									lTaskID, oAppointment.Id.UniqueId, DateTime.Now);
								rsTask.MoveNext();
								continue;
							}
						}
						else
						{
							oAppointment = new Appointment(oExchangeService);
							bNew = true;
						}
					}
					else
					{
						oAppointment = new Appointment(oExchangeService);
						bNew = true;
					}
					// The day and the time of day, as the import writes them and 158 books the resources.
					DateTime dtStart = rsTask["TaskDate"].dtValue.Date + rsTask["TaskTimeFrom"].dtValue.TimeOfDay;
					// Example: TaskDate on day D with TaskTimeFrom 09:00 and TaskTimeTo 10:30
					// gives D 09:00 to D 10:30. TaskDueDate already falls back to TaskDate in the
					// query.
					DateTime dtEnd = rsTask["TaskDueDate"].dtValue.Date + rsTask["TaskTimeTo"].dtValue.TimeOfDay;
					oAppointment.Start = dtStart;
					oAppointment.End=dtEnd;
					oAppointment.Location = rsTask["TaskLocation"].sValue;
					oAppointment.Subject = rsTask["TaskDesc"].sValue;
					oAppointment.Body = new MessageBody();
					// The body comes from TaskText through a separate query for this task and is
					// always sent as plain text.
					oAppointment.Body.Text=DataMethods.gsGetDBValue(oClientInfo, "TaskText", "tsTasks", "TaskID=" + rsTask["TaskID"].lValue, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					oAppointment.Body.BodyType=BodyType.Text;
					// Local importance 1 is low, 2 is high, and any other value is normal;
					// glSaveRemoteAppointmentToLocal maps back to 1, 2 and 0.
					switch (rsTask["Importance"].lValue)
					{
						case 1: oAppointment.Importance = Importance.Low; break;
						case 2: oAppointment.Importance=Importance.High;break;
						default: oAppointment.Importance =Importance.Normal; break;
					}
					// IsPrivate maps to Sensitivity Private, everything else to Normal, so an
					// existing Confidential or Personal setting in Exchange is overwritten.
					if (rsTask["IsPrivate"].bValue)
						oAppointment.Sensitivity=Sensitivity.Private;
					else
						oAppointment.Sensitivity=Sensitivity.Normal;

					// A reminder is set only for a non-empty ReminderDate that is no older than
					// two days before now; otherwise any reminder on the appointment is switched
					// off.
					if (rsTask["ReminderDate"].sValue.Length > 0
						&& rsTask["ReminderDate"].dtValue >= DateTime.Now.AddDays(-2))
					{
						oAppointment.ReminderDueBy = rsTask["ReminderDate"].dtValue;
						oAppointment.IsReminderSet = true;
					}
					else oAppointment.IsReminderSet = false;

					// Only series masters get a recurrence, and its pattern start is dtEnd. When
					// mGetRecurrencePattern returns null, the recurrence of an existing
					// appointment is left as it is.
					if (rsTask["TaskCycle"].lValue > 0
						&& rsTask["TaskSeriesID"].lValue > 0)
					{
						Recurrence oRecurrence=mGetRecurrencePattern(oClientInfo,rsTask["TaskCycle"].lValue,rsTask["TaskSeriesID"].lValue, dtEnd);
						if (oRecurrence != null)
						{
							oAppointment.Recurrence =oRecurrence ;
						}
					}

					// New appointments are saved without invitations and their new Exchange ID is
					// written to the mapping. Existing ones overwrite the server copy whatever its
					// state, and the mapping is not touched here.
					if (bNew)
					{
						oAppointment.Save(oCalenderFolderID, SendInvitationsMode.SendToNone);
						ExchangeMethods.gUpdateExchangeItem(oClientInfo, lConnectionID, wfEnumEntities.Tasks,
															lTaskID, oAppointment.Id.UniqueId, DateTime.Now);
					}
					else
						oAppointment.Update(ConflictResolutionMode.AlwaysOverwrite, SendInvitationsOrCancellationsMode.SendToNone);
					rsTask.MoveNext();
				}
			}
			catch (Exception e)
			{
				// Only 401 is rethrown, so the caller deactivates the connection; any other error
				// is logged and the caller moves on to the next task.
				if (e.InnerException is WebException)
				{
					WebException oWebException = (WebException)e.InnerException;
					if (oWebException.Response is HttpWebResponse)
					{
						HttpStatusCode oHttpStatusCode = ((HttpWebResponse)(oWebException.Response)).StatusCode;
						if (oHttpStatusCode == HttpStatusCode.Unauthorized)
						{
							throw;
						}
					}
				}
				if (LogInfo)
					oClientInfo.LogSysEvent("Exchange Appointment gSyncLocalItems: ConnectionID:" + lConnectionID + " / " + e.Message + " StackTrace: " + e.StackTrace);
			}
		}

		/// <summary>
		/// Erstellt die Wiederholungsmuster
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="lTaskCycle"></param>
		/// <param name="lTaskSeriesID"></param>
		/// <param name="dtTaskDueDate"></param>
		/// <returns></returns>
		private Recurrence mGetRecurrencePattern(ClientInfo oClientInfo, Int32 lTaskCycle, Int32 lTaskSeriesID, DateTime dtTaskDueDate)
		{
			// Stays null when the series row is missing or the cycle code is not handled here,
			// e.g. 0; the caller then adds no recurrence.
			Recurrence oPattern = null;
			Recordset rsTaskSeries = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsTaskSeries", "TaskSeriesID=" + lTaskSeriesID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (!rsTaskSeries.EOF)
			{
				Int32 lCount;
				switch (lTaskCycle)
				{// tdTasks.Task cycle tsTask series
					// Daily: the interval is SeriesDayCount, raised to at least 1.
					case 1://var = d, Werktäglich = d
						lCount = rsTaskSeries["SeriesDayCount"].lValue;
						if (lCount < 1) lCount = 1;
						oPattern = new Recurrence.DailyPattern(dtTaskDueDate, lCount);
						break;
					// Weekly: cycles 2 and 3 both take their interval from SeriesWeekCount. The
					// checked days are collected in Monday-to-Sunday order, and the array may be
					// empty when no day is checked.
					case 2://var = w, wöch = w
					case 3://var = w, 2 wöch = w
						lCount = rsTaskSeries["SeriesWeekCount"].lValue;
						bool bMO = rsTaskSeries["Monday"].bValue;
						bool bTU = rsTaskSeries["Tuesday"].bValue;
						bool bWE = rsTaskSeries["Wednesday"].bValue;
						bool bTH = rsTaskSeries["Thursday"].bValue;
						bool bFR = rsTaskSeries["Friday"].bValue;
						bool bSA = rsTaskSeries["Saturday"].bValue;
						bool bSU = rsTaskSeries["Sunday"].bValue;
						List<DayOfTheWeek> dayOfWeeks = new List<DayOfTheWeek>(7);
						if (bMO) dayOfWeeks.Add(DayOfTheWeek.Monday);
						if (bTU) dayOfWeeks.Add(DayOfTheWeek.Tuesday);
						if (bWE) dayOfWeeks.Add(DayOfTheWeek.Wednesday);
						if (bTH) dayOfWeeks.Add(DayOfTheWeek.Thursday);
						if (bFR) dayOfWeeks.Add(DayOfTheWeek.Friday);
						if (bSA) dayOfWeeks.Add(DayOfTheWeek.Saturday);
						if (bSU) dayOfWeeks.Add(DayOfTheWeek.Sunday);
						oPattern = new Recurrence.WeeklyPattern(dtTaskDueDate, lCount, dayOfWeeks.ToArray());
						break;
					case 4://var = m, monatl = m
					case 5://var = m, Monatlich am... = mo
					case 7://var = m, 2 mo am = m
					case 8://var = m, 2 mo am... = m
						// Monthly cycles 4, 5, 7 and 8 all share SeriesMonthCount as the interval.
						// Mode 1 repeats on day SeriesMonthDayCount; any other mode is relative to
						// a weekday.
						lCount = rsTaskSeries["SeriesMonthCount"].lValue;
						Int32 lMonthMode = rsTaskSeries["SeriesMonthMode"].lValue;
						if (lMonthMode == 1)
						{
							oPattern = new Recurrence.MonthlyPattern(dtTaskDueDate, lCount,
									rsTaskSeries["SeriesMonthDayCount"].lValue);
						}
						else
						{
							// The local week ID is one-based and the EWS index zero-based: a
							// stored 2 becomes index 1, i.e. Second. The day ID is cast straight
							// to DayOfTheWeek.
							DayOfTheWeek dow = ((DayOfTheWeek)rsTaskSeries["SeriesMonthDayID"].lValue );
							DayOfTheWeekIndex week = ((DayOfTheWeekIndex)(rsTaskSeries["SeriesMonthWeekID"].lValue - 1));
							oPattern = new Recurrence.RelativeMonthlyPattern(dtTaskDueDate, lCount, dow, week);
						}
						break;
					case 6://var=y, Jährlich=y
						// Yearly mode 1 takes month and day from the task's due date, not from the
						// series row.
						Int32 lYearMode = rsTaskSeries["SeriesYearMode"].lValue;
						if (lYearMode == 1)
						{
							oPattern = new Recurrence.YearlyPattern(dtTaskDueDate, (Month)
								dtTaskDueDate.Month, dtTaskDueDate.Day);
						}
						else
						{
							// DayOfTheWeek counts Sunday as 0 and Monday to Saturday as 1 to 6, so
							// local IDs 1 to 6 cast directly and local 7 is mapped to Sunday.
							Int32 lDay = rsTaskSeries["SeriesYearDayID"].lValue;
							DayOfTheWeek dow;
							if (lDay == 7)
							{
								dow = DayOfTheWeek.Sunday;
							}
							else
							{
								dow = ((DayOfTheWeek)lDay );
							}

							Month month = ((Month)rsTaskSeries["SeriesYearMonthID"].lValue );
							DayOfTheWeekIndex week = ((DayOfTheWeekIndex)(rsTaskSeries["SeriesYearWeekID"].lValue - 1));
							oPattern = new Recurrence.RelativeYearlyPattern(dtTaskDueDate, month, dow, week);
						}
						break;
				}
				if (oPattern != null)
				{
					// The local count excludes the first occurrence: TaskCycleCount 4 gives 5
					// occurrences. glSaveRemoteAppointmentToLocal subtracts the 1 again.
					Int32 lTaskCycleCount = rsTaskSeries["TaskCycleCount"].lValue;
					if (lTaskCycleCount > 0)
					{
						oPattern.NumberOfOccurrences = lTaskCycleCount+1;
					}
					// An end date is applied only when one is stored, i.e. later than
					// DateTime.MinValue.
					if (rsTaskSeries["SeriesEndDate"].dtValue > DateTime.MinValue)
						oPattern.EndDate = rsTaskSeries["SeriesEndDate"].dtValue;
				}
			}
			return oPattern;
		}

		/// <summary>
		/// Sync. eines remote-Termin zum lokalen Termine.
		/// </summary>
		public override void gSyncRemoteItems()
		{
			Boolean bMoreItems = false;
			try
			{
				// Nothing is synced when no folder could be resolved for the connection.
				if (oFolder != null)
				{
					// An empty SyncState means this connection has never pulled from Exchange.
					String sSyncState = DataMethods.gsGetDBValue(moClientInfo, "SyncState", "tdExchangeConnections", "ExchangeConnectionID=" + mlConnectionID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);

					if(sSyncState.bIsNullOrEmpty())
					{// wenn keine alten Termine übernommen werden, nei sync die alten Items vorbeigehen
						// When TransferPreviousItems is false or missing, the loop below walks the
						// whole folder with IDs only, 10 changes per call, and discards them. Only
						// the final state is stored, so existing Exchange items are never
						// imported. When the flag is true, the state stays empty and the main loop
						// imports the folder from its start.
						Boolean bDoNotTransferPreviousItems = DataMethods.gbGetDBValue(moClientInfo, "TransferPreviousItems", "tdExchangeConnections", "ExchangeConnectionID=" + mlConnectionID, false, PublicEnums.wfEnumDataSources.wfDataSourceData);
						if(!bDoNotTransferPreviousItems)
						{// erst mal das SyncState holen.
							do
							{
									ChangeCollection<ItemChange> changes =
										moExchangeService.SyncFolderItems(oFolder, PropertySet.IdOnly,
																		  null, 10,
																		  SyncFolderItemsScope.NormalItems,
																		  sSyncState);
									sSyncState = changes.SyncState;
									bMoreItems = changes.MoreChangesAvailable;
							}
							while (bMoreItems);
							DataMethods2.glDBUpdate(moClientInfo, "tdExchangeConnections", "SyncState=" + sSyncState.gs2Sql(), "ExchangeConnectionID=" + mlConnectionID);
						}
					}

					// The same day window as the local side; appointments that end before booking
					// date minus LastDays are skipped.
					Int32 lLastDays = DataMethods.glGetDBValue(moClientInfo, "ISNULL(LastDays,30)", "tdExchangeConnections", "ExchangeConnectionID=" + mlConnectionID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

					bMoreItems = false;
					do
					{
						// The state is re-read on every page because the end of the previous page
						// wrote it back. A page that failed leaves the stored state at the last
						// good page.
						sSyncState = DataMethods.gsGetDBValue(moClientInfo, "SyncState", "tdExchangeConnections", "ExchangeConnectionID=" + mlConnectionID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
						// The first pass only needs the ID and End, for the date check; full
						// properties are loaded later and only for kept items.
						PropertySet oPropertySet = new PropertySet(BasePropertySet.IdOnly, AppointmentSchema.End);
						ChangeCollection<ItemChange> oChanges = moExchangeService.SyncFolderItems(oFolder, oPropertySet, null, 10, SyncFolderItemsScope.NormalItems, sSyncState);

						// Three passes: classify each change, load properties for the kept items
						// in one batch, then apply the changes in their original order.
						if (oChanges.Count != 0)
						{
							List<Item> items = new List<Item>();
							HashSet<String> deletedItems = new HashSet<String>();//Items (String sItemUniqueID), die bereits gelöscht wurden und nicht bearbeitet werden sollen			
							HashSet<String> outDatedItems = new HashSet<String>();//Items, die zurückliegen 
							foreach (ItemChange change in oChanges)
							{
								// A change whose ID already sits in the pending-delete list came
								// from a local deletion; it is skipped so the local task is neither
								// deleted a second time (a remote delete) nor made again (a create
								// or update before the pending delete reaches Exchange). The ID
								// comparison is case-sensitive via the collation because EWS IDs
								// are case-sensitive.
								if (DataMethods.gbDBExists(moClientInfo, "PendingDeleteItemID", "tdExchangePendingDeletes", 
									"DeletedExchangeItemID=" + DataTools.gsStr2Sql(change.ItemId.UniqueId) + " COLLATE Latin1_General_CS_AS "+
									" AND Entity='Appointment' AND ExchangeConnectionID=" + mlConnectionID, PublicEnums.wfEnumDataSources.wfDataSourceData))
									deletedItems.Add(change.ItemId.UniqueId);
								else if (change.ChangeType == ChangeType.Delete) { }
								else if (change.Item!=null)
								{
									// Only items whose exact type is Appointment pass; derived
									// types such as meeting messages are added to the skip set and
									// logged. Delete changes never reach this branch and are not
									// added to items.
									if (change.Item.GetType()==typeof(Appointment))
									{
										Appointment oAppointment=(Appointment)change.Item;
										//wenn vergangene Einträge nicht gespeichert werden sollen
										DateTime dtLastSyncDate = moClientInfo.oClientProperties.dtBookingDate.Date.AddDays(-lLastDays);
										// An End of DateTime.MinValue counts as unknown and the
										// item is kept. With LastDays 30, an appointment ending 31
										// days before the booking date is skipped.
										if (oAppointment.End > DateTime.MinValue
											&& oAppointment.End.Date<dtLastSyncDate)
										{
											outDatedItems.Add(change.ItemId.UniqueId);
											continue;
										}
									}
									else
									{
										outDatedItems.Add(change.ItemId.UniqueId);
										if (LogInfo)
											moClientInfo.LogSysEvent("ConnectionID:" + mlConnectionID + " nicht von Appointment-Type : " + change.Item.GetType().ToString());
										continue;
									}
									items.Add(change.Item);
								}
							}
							// TextBody is requested for every version except the four listed,
							// which load first-class properties only.
							if (items.Count > 0)
							{
								oPropertySet = new PropertySet(BasePropertySet.FirstClassProperties);
								//hier kein ItemSchema.TextBody: angeforderte Eigenschaften können nicht abgerufen werden
								if (moEWSVersion == ExchangeVersion.Exchange2007_SP1 ||
									moEWSVersion == ExchangeVersion.Exchange2010 ||
									moEWSVersion == ExchangeVersion.Exchange2010_SP1 ||
									moEWSVersion == ExchangeVersion.Exchange2010_SP2)
								{ }
								else
									oPropertySet.Add(ItemSchema.TextBody);
								// One batched call fills in the properties on the same Item
								// objects that the changes hold, so the apply pass sees full data.
								moExchangeService.LoadPropertiesForItems(items, oPropertySet);
							}

							foreach (ItemChange change in oChanges)
							{
								//alte Items nicht bearbeiten
								if (outDatedItems.Contains(change.ItemId.UniqueId))
									continue;
								//zu löschende Items auch nicht bearbeiten
								if(deletedItems.Contains(change.ItemId.UniqueId))
									continue;

								// By now every non-delete change left is an Appointment, because
								// the other item types were put in the skip set.
								if (change.ChangeType == ChangeType.Delete)
									gbDeleteRemoteAppointmentInLocal(moClientInfo, mlConnectionID, change.ItemId.UniqueId);
								else if (change.Item !=null)
								{
									Appointment oExchangeAppointment = (Appointment)change.Item;
									glSaveRemoteAppointmentToLocal(moClientInfo, mlConnectionID,
										oFolder, msOwner, mlResourceID, oExchangeAppointment);
								}
							}
						}
						// glSaveRemoteAppointmentToLocal records its failures in oErrors. With no
						// errors the page's state is stored; otherwise the errors are logged and
						// cleared and the loop stops, so the next run fetches the same page again
						// from the last stored state.
						if (moClientInfo.oErrors.sErrText().Length == 0)
							DataMethods2.glDBUpdate(moClientInfo, "tdExchangeConnections", "SyncState=" + oChanges.SyncState.gs2Sql(),
								"ExchangeConnectionID=" + mlConnectionID);
						else
						{
							if (LogInfo)
								moClientInfo.LogSysEvent("SyncRemoteItems: ConnectionID: " + mlConnectionID + " / " + moClientInfo.oErrors.sErrText());
							moClientInfo.oErrors.bClear();
							break;
						}

						bMoreItems = oChanges.MoreChangesAvailable;
					} while (bMoreItems);
				}
			}
			catch (Exception e)
			{
				// Any exception ends this run; the state of the last completed page remains
				// stored.
				if (LogInfo)
					moClientInfo.LogSysEvent("gSyncRemoteItems " + mlConnectionID + " / Appointment:" + e.Message + " StackTrace:" + e.StackTrace);
			}
		}

		/// <summary>
		/// Lt. EWS-Dokumentation wird der defaultmäßige Kalenderordner angenommen.
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="oExchangeService"></param>
		/// <param name="sCalendarExchangeFolderID"></param>
		/// <returns></returns>
		public FolderId goGetConnectionAppointmentFolder(ClientInfo oClientInfo, ExchangeService oExchangeService, String sCalendarExchangeFolderID)
		{
			// The string must not be null, because Length is read outside the try. Empty means the
			// mailbox's default calendar; an ID that FolderId rejects yields null.
			FolderId oFolderID=null;
			if (sCalendarExchangeFolderID.Length > 0)
			{
				try
				{
					oFolderID = new FolderId(sCalendarExchangeFolderID);
				}
				catch
				{
					oFolderID = null;
				}
			}
			else
				oFolderID = new FolderId(WellKnownFolderName.Calendar);
			return oFolderID;
		}

		/// <summary>
		/// entfernter Termin lokal löschen. Termin wird nicht sofort gelöscht.
		/// wegen evlt. Tourplanning-Verknüpfung
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="lConnectionID"></param>
		/// <param name="sItemID"></param>
		/// <returns></returns>
		public Boolean gbDeleteRemoteAppointmentInLocal(ClientInfo oClientInfo, Int32 lConnectionID, String sItemID)
		{
			// Finds the local task mapped to this Exchange ID for this connection, compared
			// case-sensitively; 0 when there is none.
			Int32 lTaskID = DataMethods.glGetDBValue(oClientInfo, "TaskID", 
				"tsTasks t LEFT JOIN tdExchangeRecordItems eri ON " +
				" t.TaskID=eri.RecordID AND eri.ExchangeConnectionID=" + lConnectionID + 
				" AND eri.EntityID=" + (Int32)wfEnumEntities.Tasks, "ExchangeItemID=" + sItemID.gs2Sql() + " COLLATE Latin1_General_CS_AS ",
				0, PublicEnums.wfEnumDataSources.wfDataSourceData);
			// No mapped task counts as success, because there is nothing to delete. A task that
			// cannot be loaded returns false.
			if (lTaskID > 0)
			{
				General.Appointment oAppointment = new General.Appointment();
				if (oAppointment.gbLoad(oClientInfo, lTaskID))
					return oAppointment.gbDel();// löscht alle Reihen-Vorkommen
				return false;
			}
			return true;
		}

		/// <summary>
		/// neuer Termin von remote sichern
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="lConnectionID"></param>
		/// <param name="oCalenderFolderID">Kalender im Postfach</param>
		/// <param name="sCreatorName"></param>
		/// <param name="lResourceID"></param>
		/// <param name="oExchangeAppointment"></param>
		/// <returns></returns>
		public Int32 glSaveRemoteAppointmentToLocal(ClientInfo oClientInfo, Int32 lConnectionID,
			FolderId oCalenderFolderID,
			String sCreatorName, Int32 lResourceID, Appointment oExchangeAppointment)
		{
			// Resolves the local TaskID for the appointment, 0 when unmapped, and hands over to
			// the overload that does the save.
			Int32 lTaskID = DataMethods.glGetDBValue(oClientInfo, "TaskID", 
				"tsTasks t LEFT JOIN tdExchangeRecordItems eri ON " +
				" t.TaskID=eri.RecordID AND eri.ExchangeConnectionID=" + lConnectionID + "" +
				" AND eri.EntityID="+ (Int32)wfEnumEntities.Tasks,
				"ExchangeItemID=" + oExchangeAppointment.Id.UniqueId.gs2Sql() + " COLLATE Latin1_General_CS_AS",
				0, PublicEnums.wfEnumDataSources.wfDataSourceData);
			return glSaveRemoteAppointmentToLocal(oClientInfo, lConnectionID, oCalenderFolderID, sCreatorName, lResourceID, lTaskID, oExchangeAppointment);
		}
		/// <summary>
		/// Termin speichern
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="lConnectionID"></param>
		/// <param name="oCalenderFolderID">Kalender im Postfach</param>
		/// <param name="sCreatorName"></param>
		/// <param name="lResourceID"></param>
		/// <param name="lTaskID">lokale TaskID, falls schon vorhanden</param>
		/// <param name="oExchangeAppointment"></param>
		/// <returns></returns>
		public Int32 glSaveRemoteAppointmentToLocal(ClientInfo oClientInfo, Int32 lConnectionID, 
									FolderId oCalenderFolderID, 
									String sCreatorName, Int32 lResourceID,
									Int32 lTaskID, Appointment oExchangeAppointment)
		{
			try
			{
				// Captured before saving and later written to the mapping as the sync time.
				DateTime dtModifiydDate=DateTime.Now;
				General.Appointment oAppointment = new General.Appointment();
				// gbNew prepares an empty record; gbLoad replaces it when the task already exists.
				oAppointment.gbNew(oClientInfo);
				if (lTaskID > 0)
				{// ist schon vergeben
					// Local ChangeDate at or after Exchange's LastModifiedTime means the local
					// copy wins: nothing is written and the existing ID is returned. A task that
					// cannot be loaded is treated as absent, so a new task is created.
					if (oAppointment.gbLoad(oClientInfo, lTaskID))
					{
						if (oAppointment.oMember.get_dtProp("ChangeDate", new DateTime(0)) >= oExchangeAppointment.LastModifiedTime)
							return lTaskID;
					}
					else lTaskID = 0;// ist inaktiv
				}
				if (lTaskID == 0)
				{
					// Only new tasks record their source connection; gbDeleteAllLocalAppointments
					// selects on this column.
					oAppointment.oMember.set_Prop("ImportedFromExchangeConnectionID", lConnectionID);
					oAppointment.oMember.set_Prop("UserName",sCreatorName);
					oAppointment.oMember.set_Prop("CreatorName",sCreatorName);
				}

				try
				{
					// Reminder date and time are stored as strings through the current culture's
					// short date and long time formats. An exception while reading the reminder is
					// ignored and leaves these fields unchanged.
					if (oExchangeAppointment.IsReminderSet)
					{
						oAppointment.oMember.set_Prop("ReminderDate", oExchangeAppointment.ReminderDueBy.ToShortDateString());
						oAppointment.oMember.set_Prop("ReminderTime", oExchangeAppointment.ReminderDueBy.ToLongTimeString());
					}
					else
					{
						oAppointment.oMember.set_Prop("ReminderDate", "");
						oAppointment.oMember.set_Prop("ReminderTime", "");
					}
				}
				catch { }

				// The location is cut to its first 100 characters.
				oAppointment.oMember.set_Prop("TaskLocation", oExchangeAppointment.Location.gsLeft(100));
				oAppointment.oMember.set_Prop("TaskDesc", oExchangeAppointment.Subject);
				oAppointment.oMember.set_Prop("TaskText", ExchangeMethods.msGetBodyText(oExchangeAppointment));
				switch (oExchangeAppointment.Importance)
				{
					case Importance.High:
						oAppointment.oMember.set_Prop("Importance", 2);
						break;
					case Importance.Low:
						oAppointment.oMember.set_Prop("Importance", 1);
						break;
					default:
						oAppointment.oMember.set_Prop("Importance", 0);
						break;
				}
				if (oExchangeAppointment.Sensitivity == Sensitivity.Private)
					oAppointment.oMember.set_Prop("IsPrivate", true);
				else
					oAppointment.oMember.set_Prop("IsPrivate", false);

				if (oExchangeAppointment.Recurrence != null)
				{
					// The pattern type is picked by its class name. Local cycle codes: 1 daily, 2
					// weekly, 4 monthly, 6 yearly. An unhandled pattern stores cycle 0 and is
					// logged.
					Type type = oExchangeAppointment.Recurrence.GetType();
					switch (type.Name)
					{
						case "DailyPattern":
							Recurrence.DailyPattern oDailyPattern = (Recurrence.DailyPattern)oExchangeAppointment.Recurrence;
							//var = d, Werktäglich = d
							oAppointment.oMember.set_Prop("TaskCycle", 1);
							// SeriesDayMode 0 is a plain daily series; 1 is the workday form set
							// by the weekly branch below.
							oAppointment.oMember.set_Prop("SeriesDayCount", oDailyPattern.Interval);
							oAppointment.oMember.set_Prop("SeriesDayMode", 0);// täglich
							break;
						case "WeeklyPattern":
							Recurrence.WeeklyPattern oWeeklyPattern = (Recurrence.WeeklyPattern)oExchangeAppointment.Recurrence;
							//var = w, wöch = w
							oAppointment.oMember.set_Prop("TaskCycle", 2);
							oAppointment.oMember.set_Prop("SeriesWeekCount", oWeeklyPattern.Interval);
							// All seven flags are first reset to 0, so days removed in Exchange
							// are also cleared on an existing task; -1 marks a checked day.
							foreach (String sDayProp in new String[] { "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday", "Sunday" })
								oAppointment.oMember.set_Prop(sDayProp, 0);
							foreach (DayOfTheWeek Day in oWeeklyPattern.DaysOfTheWeek)
							{
								switch (Day)
								{
									case DayOfTheWeek.Monday: oAppointment.oMember.set_Prop("Monday", -1); break;
									case DayOfTheWeek.Tuesday: oAppointment.oMember.set_Prop("Tuesday", -1); break;
									case DayOfTheWeek.Wednesday: oAppointment.oMember.set_Prop("Wednesday", -1); break;
									case DayOfTheWeek.Thursday: oAppointment.oMember.set_Prop("Thursday", -1); break;
									case DayOfTheWeek.Friday: oAppointment.oMember.set_Prop("Friday", -1); break;
									case DayOfTheWeek.Saturday: oAppointment.oMember.set_Prop("Saturday", -1); break;
									case DayOfTheWeek.Sunday: oAppointment.oMember.set_Prop("Sunday", -1); break;
									// Weekday expands to Monday to Friday and WeekendDay to
									// Saturday and Sunday; other values, such as Day, are only
									// logged.
									case DayOfTheWeek.Weekday:
										oAppointment.oMember.set_Prop("Monday", -1);
										oAppointment.oMember.set_Prop("Tuesday", -1);
										oAppointment.oMember.set_Prop("Wednesday", -1);
										oAppointment.oMember.set_Prop("Thursday", -1);
										oAppointment.oMember.set_Prop("Friday", -1);
										break;
									case DayOfTheWeek.WeekendDay:
										oAppointment.oMember.set_Prop("Saturday", -1);
										oAppointment.oMember.set_Prop("Sunday", -1);
										break;
									default:
										oClientInfo.LogSysEvent("Exhange SaveglSaveAppointmentTask WeeklyPattern nicht verarbeitet: " + Day.ToString());
										break;
								}
							}
							// Monday through Friday all set, with a weekly interval of 1 and no
							// weekend day, is stored as a workday daily series
							// (TaskCycle 1, SeriesDayMode 1). This matches the Weekday case and
							// the case where the five days are listed one by one.
							if (oAppointment.oMember.get_lProp("Monday",0) == -1)
							{
								if (oAppointment.oMember.get_lProp("Tuesday", 0) == -1)
								{
									if (oAppointment.oMember.get_lProp("Wednesday", 0) == -1)
									{
										if (oAppointment.oMember.get_lProp("Thursday", 0) == -1)
										{
											if (oAppointment.oMember.get_lProp("Friday", 0) == -1
												&& oWeeklyPattern.Interval == 1
												&& oAppointment.oMember.get_lProp("Saturday", 0) != -1
												&& oAppointment.oMember.get_lProp("Sunday", 0) != -1)
											{// ist werktäglich
												oAppointment.oMember.set_Prop("TaskCycle", 1);
												oAppointment.oMember.set_Prop("SeriesDayMode", 1);
												oAppointment.oMember.set_Prop("SeriesDayCount", oWeeklyPattern.Interval);// ist 1
												oAppointment.oMember.set_Prop("SeriesWeekCount", 0);
											}
										}
									}
								}
							}
							break;
						case "MonthlyPattern":
							Recurrence.MonthlyPattern oMonthlyPattern = (Recurrence.MonthlyPattern)oExchangeAppointment.Recurrence;
							//var = m, monatl = m
							oAppointment.oMember.set_Prop("TaskCycle", 4);
							// Mode 1 with SeriesMonthDayCount is the same pair that
							// mGetRecurrencePattern reads to rebuild a MonthlyPattern.
							oAppointment.oMember.set_Prop("SeriesMonthMode", 1); //1 - täglich
							oAppointment.oMember.set_Prop("SeriesMonthCount", oMonthlyPattern.Interval);
							oAppointment.oMember.set_Prop("SeriesMonthDayCount", oMonthlyPattern.DayOfMonth);
							break;
						case "RelativeMonthlyPattern":
							Recurrence.RelativeMonthlyPattern oRelativMonthlyPattern = (Recurrence.RelativeMonthlyPattern)oExchangeAppointment.Recurrence;
							//var = m, Monatlich am... = mo
							oAppointment.oMember.set_Prop("TaskCycle", 4);
							oAppointment.oMember.set_Prop("SeriesMonthCount", oRelativMonthlyPattern.Interval);
							oAppointment.oMember.set_Prop("SeriesMonthMode", 2); //2 - wie Tag, Woche,...
							oAppointment.oMember.set_Prop("SeriesMonthDayID", oRelativMonthlyPattern.DayOfTheWeek);
							oAppointment.oMember.set_Prop("SeriesMonthWeekID", lGetDorradorWeekID(oRelativMonthlyPattern.DayOfTheWeekIndex));
							break;
						case "YearlyPattern":
							//var=y, Jährlich=y
							Recurrence.YearlyPattern oYearlyPattern = (Recurrence.YearlyPattern)oExchangeAppointment.Recurrence;
							// SeriesYearMode 1; on the way back mGetRecurrencePattern takes month
							// and day from the task date, not from these fields.
							oAppointment.oMember.set_Prop("TaskCycle", 6);
							oAppointment.oMember.set_Prop("SeriesDayCount", 1);
							oAppointment.oMember.set_Prop("SeriesYearMode", 1);
							oAppointment.oMember.set_Prop("SeriesYearDayCount", oYearlyPattern.DayOfMonth);
							oAppointment.oMember.set_Prop("SeriesYearMonthID", DataTypeFunctions.glCInt(oYearlyPattern.Month));
							break;
						case "RelativeYearlyPattern":
							Recurrence.RelativeYearlyPattern oRelativYearlyPattern = (Recurrence.RelativeYearlyPattern)oExchangeAppointment.Recurrence;
							oAppointment.oMember.set_Prop("TaskCycle", 6);
							oAppointment.oMember.set_Prop("SeriesDayCount", 1);
							oAppointment.oMember.set_Prop("SeriesYearWeekID", lGetDorradorWeekID(oRelativYearlyPattern.DayOfTheWeekIndex));
							oAppointment.oMember.set_Prop("SeriesYearMode", 2);
							oAppointment.oMember.set_Prop("SeriesYearMonthID", DataTypeFunctions.glCInt(oRelativYearlyPattern.Month));
							// Local day IDs run 1 for Monday to 7 for Sunday, matching the read
							// side's handling of 7. Values such as Weekday or Day set no
							// SeriesYearDayID.
							switch (oRelativYearlyPattern.DayOfTheWeek)
							{
								case DayOfTheWeek.Monday: oAppointment.oMember.set_Prop("SeriesYearDayID", 1); break;
								case DayOfTheWeek.Tuesday: oAppointment.oMember.set_Prop("SeriesYearDayID", 2); break;
								case DayOfTheWeek.Wednesday: oAppointment.oMember.set_Prop("SeriesYearDayID", 3); break;
								case DayOfTheWeek.Thursday: oAppointment.oMember.set_Prop("SeriesYearDayID", 4); break;
								case DayOfTheWeek.Friday: oAppointment.oMember.set_Prop("SeriesYearDayID", 5); break;
								case DayOfTheWeek.Saturday: oAppointment.oMember.set_Prop("SeriesYearDayID", 6); break;
								case DayOfTheWeek.Sunday: oAppointment.oMember.set_Prop("SeriesYearDayID", 7); break;
							}
							break;
						default:
							oAppointment.oMember.set_Prop("TaskCycle", 0);
							oAppointment.oMember.set_Prop("SeriesDayCount", 0);
							oClientInfo.LogSysEvent("Exchange: glSaveAppointment unbearbeitet Recurrence: " + oExchangeAppointment.Recurrence.GetType().Name.ToString());
							break;
					}
					// End data is copied only for a recognised pattern that has an end. The
					// occurrence count is stored minus one: 5 occurrences become TaskCycleCount 4.
					if (oAppointment.oMember.get_lProp("TaskCycle",0) != 0
						&& oExchangeAppointment.Recurrence.HasEnd)
					{
						if(oExchangeAppointment.Recurrence.NumberOfOccurrences.HasValue)
							oAppointment.oMember.set_Prop("TaskCycleCount", oExchangeAppointment.Recurrence.NumberOfOccurrences.Value - 1);
						if(oExchangeAppointment.Recurrence.EndDate.HasValue)
							oAppointment.oMember.set_Prop("SeriesEndDate", oExchangeAppointment.Recurrence.EndDate);
					}
				}

				oAppointment.oMember.set_Prop("CreationDate", oExchangeAppointment.DateTimeCreated);
				// An all-day event uses only its start date: the task runs on that day from
				// 00:00:00 to 23:59:59, and the Exchange End is ignored.
				if (oExchangeAppointment.IsAllDayEvent)
				{
					oAppointment.oMember.set_Prop("TaskDueDate", oExchangeAppointment.Start.Date);
					oAppointment.oMember.set_Prop("TaskDate", oExchangeAppointment.Start.Date);
					oAppointment.oMember.set_Prop("TaskTimeFrom", "00:00:00");
					oAppointment.oMember.set_Prop("TaskTimeTo", "23:59:59");
				}
				else
				{
					oAppointment.oMember.set_Prop("TaskDate", oExchangeAppointment.Start.Date );
					oAppointment.oMember.set_Prop("TaskDueDate", oExchangeAppointment.End.Date);
					// The times are stored as strings through the current culture's long time
					// format.
					oAppointment.oMember.set_Prop("TaskTimeFrom", oExchangeAppointment.Start.ToLongTimeString());
					oAppointment.oMember.set_Prop("TaskTimeTo", oExchangeAppointment.End.ToLongTimeString());
				}

				if (lTaskID == 0)
					oAppointment.oMember.set_Prop("TaskType", 0);
				// A new task gets one allocation for this connection's resource. Existing
				// allocations only get their description refreshed from the new TaskDesc.
				if (lTaskID == 0)
				{// neuer Termin
					AppointmentResource oAppointmentResource = new AppointmentResource();
					oAppointmentResource.lResourceID = lResourceID;
					oAppointment.AppointmentResources.bAdd(oAppointmentResource, -1);
				}
				else if (oAppointment.AppointmentResources != null)
				{// evlt. Text der Aufgabe ändern wegen Historie
					foreach (AppointmentResource oAppointmentResource in oAppointment.AppointmentResources)
						oAppointmentResource.sAllocationDesc = oAppointment.oMember.get_sProp("TaskDesc", "");
				}

				// Cycle counts above 100 are capped: 250 occurrences, stored as 249, become 100.
				if (oAppointment.oMember.get_lProp("TaskCycle",0) > 0)
				{// wenn zu Viele sich wiederholen, wird wahrscheinlich sich bei der Reihe vertan
					if (oAppointment.oMember.get_lProp("TaskCycleCount",0) > 100)
						oAppointment.oMember.set_Prop("TaskCycleCount", 100);
				}
				// speicher nur reihen, die noch aktuell
				if (oAppointment.oMember.get_lProp("TaskSeriesID",0) == 0
					|| (oAppointment.oMember.get_lProp("TaskSeriesID",0)> 0 
						&& oAppointment.oMember.get_dtProp("TaskDate", new DateTime(0)) < DateTime.Now.AddYears(1)))
				{
					// Tasks of a series are saved only when they start less than a year from now;
					// otherwise nothing is written and the ID stays as it was, 0 for a new task.
					// NoChangeDateUpdate is set and the change-date check is off for this save.
					oAppointment.oMember.set_Prop("NoChangeDateUpdate", true);
					Boolean bCheckChangeDate = false;
					lTaskID = oAppointment.glSave(oClientInfo, false, bCheckChangeDate);
					// The mapping is written only when glSave returned a valid ID; it stores the
					// Exchange ID and the time captured at the start.
					if (lTaskID > 0)
						ExchangeMethods.gUpdateExchangeItem(oClientInfo, lConnectionID, wfEnumEntities.Tasks,
														lTaskID, oExchangeAppointment.Id.UniqueId, dtModifiydDate);
				}
			}
			catch (Exception e)
			{
				// The error goes to oErrors, which makes gSyncRemoteItems stop before storing the
				// page's state.
				oClientInfo.oErrors.bAdd("Exchange Save Appointment: " + e.Message);
				if (LogInfo)
					oClientInfo.LogSysEvent("Exchange Save Appointment: " + e.Message + " / " + e.StackTrace);
			}
			return lTaskID;
		}

		/// <summary>
		/// Zuordnung dorrador/ExchangeWeek
		/// </summary>
		/// <param name="oWeekIndex"></param>
		/// <returns></returns>
		private static Int32 lGetDorradorWeekID(DayOfTheWeekIndex oWeekIndex)
		{
			// Maps the EWS week index to the local week ID: First to Fourth give 1 to 4, and Last
			// or any other value also gives 4.
			switch (oWeekIndex)
			{
				case DayOfTheWeekIndex.First: return 1;
				case DayOfTheWeekIndex.Second: return 2;
				case DayOfTheWeekIndex.Third: return 3;
				case DayOfTheWeekIndex.Fourth: return 4;
				case DayOfTheWeekIndex.Last: return 4;
				default: return 4;
			}
		}

		/// <summary>
		/// löscht alle lokalen Termine, die von der Verbindung kommen 
		/// und stellt Verbindung auf Start zurück
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="lExchangeConnectionID"></param>
		/// <returns></returns>
		public static Boolean gbDeleteAllLocalAppointments(ClientInfo oClientInfo, Int32 lExchangeConnectionID)
		{
			// A connection ID of 0 or below does nothing and reports success.
			if (lExchangeConnectionID > 0)
			{
				try
				{
					// Every task imported by this connection is deleted through its business
					// object; tasks that fail to load are skipped.
					Recordset rsTasks = DataMethods.grsGetDBRecordset(oClientInfo, "TaskID",
						"tsTasks", "ImportedFromExchangeConnectionID=" + lExchangeConnectionID,
						"", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					while (!rsTasks.EOF)
					{
						General.Appointment oAppointment = new General.Appointment();
						if (oAppointment.gbLoad(oClientInfo, rsTasks["TaskID"].lValue))
							oAppointment.gbDel();
						rsTasks.MoveNext();
					}
					// Clearing LastSyncDate and SyncState makes the next remote sync start as a
					// first sync. Clearing the mapping rows' LastSyncDate makes every mapped task
					// a candidate for the local-to-Exchange sync again.
					DataMethods2.glDBUpdate(oClientInfo, "tdExchangeConnections", "LastSyncDate=NULL,SyncState=NULL", "ExchangeConnectionID=" + lExchangeConnectionID);
                    DataMethods2.glDBUpdate(oClientInfo, "tdExchangeRecordItems", "LastSyncDate=NULL", 
						"ExchangeConnectionID=" + lExchangeConnectionID + " AND EntityID=" + (Int32)wfEnumEntities.Tasks);

				}
				catch (Exception e)
				{
					// Tasks deleted before the failure stay deleted; the connection reset may not
					// have run.
					oClientInfo.oErrors.bAdd("Fehler beim Löschen der Termine:" + e.Message);
					return false;
				}
			}
			return true;
		}

		/// <summary>
		/// markiert Termin für die Löschung
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="lTaskID"></param>
		public static void gbMarkForDeleting(ClientInfo oClientInfo, Int32 lTaskID)
		{
			// Covers every connection this task is mapped to, and only rows with a non-empty
			// Exchange ID.
			Recordset rsExchangeRecordItems = DataMethods.grsGetDBRecordset(oClientInfo,
				"ExchangeItemID,ExchangeConnectionID", "tdExchangeRecordItems",
				"isNull(ExchangeItemID,'')<>'' AND EntityID=" + (Int32)wfEnumEntities.Tasks + " AND RecordID=" + lTaskID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			while (!rsExchangeRecordItems.EOF)
			{
				// An ID already queued for the connection, compared case-sensitively, is not
				// inserted again, so repeated calls add no duplicates.
				if (!DataMethods.gbDBExists(oClientInfo, "PendingDeleteItemID", "tdExchangePendingDeletes",
					"DeletedExchangeItemID=" + DataTools.gsStr2Sql(rsExchangeRecordItems["ExchangeItemID"].sValue) + 
					"  COLLATE Latin1_General_CS_AS " +
					"  AND Entity='Appointment' " +
					" AND ExchangeConnectionID=" + rsExchangeRecordItems["ExchangeConnectionID"].lValue,
					PublicEnums.wfEnumDataSources.wfDataSourceData))
				{
					// The new queue row gets its key from glGetNextRecordID before the insert.
					Int32 lPendingDeleteItemID = RecordID.glGetNextRecordID(oClientInfo, "tdExchangePendingDeletes");
					DataMethods2.glDBExecute(oClientInfo, 
						"INSERT INTO tdExchangePendingDeletes (PendingDeleteItemID,DeletedExchangeItemID,Entity," +
						"ExchangeConnectionID)" +
						"  VALUES (" + lPendingDeleteItemID + "," + DataTools.gsStr2Sql(rsExchangeRecordItems["ExchangeItemID"].sValue) + ",'Appointment',"
						+ rsExchangeRecordItems["ExchangeConnectionID"].lValue
					+ ")");
				}
				rsExchangeRecordItems.MoveNext();
			}
		}



		/// <summary>
		/// löscht lokale Termine, die im Exchange gelöscht wurden
		/// </summary>
		public override void gDeleteLocalPendingItems()
		{
			try
			{
				// Works through this connection's queue of local deletions; each entry is deleted
				// in Exchange by gDeleteLocalPendingItem.
				Recordset rsPendingDeletes =
					DataMethods.grsGetDBRecordset(moClientInfo, "PendingDeleteItemID,DeletedExchangeItemID",
					"tdExchangePendingDeletes", "Entity='Appointment' AND ExchangeConnectionID=" + mlConnectionID,
					"", "",PublicEnums.wfEnumDataSources.wfDataSourceData);
				while (!rsPendingDeletes.EOF)
				{
					gDeleteLocalPendingItem(moClientInfo, mlConnectionID, moExchangeService, oFolder,
						rsPendingDeletes["PendingDeleteItemID"].lValue, rsPendingDeletes["DeletedExchangeItemID"].sValue);
					rsPendingDeletes.MoveNext();
				}
			}
			catch (Exception e)
			{
				if (LogInfo)
					moClientInfo.LogSysEvent("Exchange Appointment gDeleteLocalPendingItems:" + e.Message + " StackTrace: " + e.StackTrace);
			}
		}

		/// <summary>
		/// löscht lokalen Termine, die im Exchange gelöscht wurden
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="lConnectionID"></param>
		/// <param name="oExchangeService"></param>
		/// <param name="oCalenderFolderID"></param>
		/// <param name="lPendingDeleteItemID"></param>
		/// <param name="sDeletedExchangeItemID"></param>
		private void gDeleteLocalPendingItem(ClientInfo oClientInfo, Int32 lConnectionID, 
			ExchangeService oExchangeService,
			FolderId oCalenderFolderID, 
			Int32 lPendingDeleteItemID, String sDeletedExchangeItemID)
		{
			try
			{
				// The queued ID is searched in the connection folder. A match is soft-deleted;
				// without a match there is nothing left to delete in Exchange.
				SearchFilter sfSearchFilter = new SearchFilter.IsEqualTo(ItemSchema.Id, sDeletedExchangeItemID);

				// Exchange WebServices API request to Find Items in the folder based on SearchFilter.
				FindItemsResults<Item> findResults =
					  oExchangeService.FindItems(oCalenderFolderID, sfSearchFilter,
					  new ItemView(10));
				if (findResults.TotalCount > 0)
				{
					Appointment oAppointment = (Appointment)findResults.Items[0];
					oAppointment.Load();
					oAppointment.Delete(DeleteMode.SoftDelete);
				}
				// The queue row is removed whether or not the item was found. On an exception the
				// row stays, so it is retried on the next run and gSyncRemoteItems keeps skipping
				// that ID meanwhile.
				DataMethods2.glDBDelete(oClientInfo, "tdExchangePendingDeletes", "PendingDeleteItemID=" + lPendingDeleteItemID + " AND ExchangeConnectionID=" + lConnectionID);
			}
			catch (Exception e)
			{
				if (LogInfo)
					oClientInfo.LogSysEvent("Exchange Appointment gDeleteLocalPendingItem:" + e.Message + " StackTrace: " + e.StackTrace);
			}
		}

	}
}
