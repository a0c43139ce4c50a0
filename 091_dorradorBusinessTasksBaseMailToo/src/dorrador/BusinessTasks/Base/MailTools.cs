/*
 * Fetches mail for a configured mail folder through a provider object chosen by the folder's type.
 * While fetching keeps failing, it keeps an error log row and a linked task for the folder, and it
 * closes that task again after a fetch succeeds. gbGetMails loads the folder properties, resolves
 * and creates the provider, and calls its gbGetMail; a failure goes to gbAddMailErrorLog and a
 * success to gbClearMailErrorLog. gbStartSearchMails runs _gbSearchMails either inline or on the
 * thread pool; the search writes matching MailIDs into tsTempMailSearchResults and uses the
 * per-user client values SearchMailReady and SearchMailStop to coordinate with callers. The
 * gbSaveMail overloads fill in defaults and forward along a chain.
 */
using System;
using System.Data;
using System.Text;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Email;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Document;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Base.General;

namespace dorrador.BusinessTasks.Base
{
    namespace MailTools
    {

        public partial class MailTools
        {

            /// <summary>
            /// Convenience overload that keeps mails already stored, because it passes false for
            /// bDeleteExistingMails.
            /// </summary>
            public static bool gbGetMails(ClientInfo oClientInfo, int lMailFolderID, bool bDelete)
            {
                return gbGetMails(oClientInfo, lMailFolderID, bDelete, false);
            }


            /// <summary>
            /// Returns true only when the provider's gbGetMail succeeds. Only provider-level
            /// failures, a false return or an exception, write to the error log and the task.
            /// Failures before the provider runs (missing properties, unknown folder type, provider
            /// creation) return false and at most log a system event.
            /// </summary>
            public static bool gbGetMails(ClientInfo oClientInfo, int lMailFolderID, bool bDelete, bool bDeleteExistingMails)
            {
                dorrador.Sys.Email.IMailFolder oMailProvider;
                DynamicObject oFolderProperties;
                string sMailFolderType;
                Recordset rsProvider;

                // A null result stops the fetch before any provider lookup, so no error task is
                // raised in this case.
                oFolderProperties = moLoadFolderProperties(oClientInfo, lMailFolderID);

                if (oFolderProperties == null)
                {
                    oClientInfo.LogSysEvent("Fehler beim Einlesen der MailFolder Properties");
                    return false;
                }

                //Provider ermitteln
                sMailFolderType = DataMethods.gsGetDBValue(oClientInfo, "MailFolderType", "tdMailFolders", "MailFolderID=" + lMailFolderID.ToString(), "", wfEnumDataSources.wfDataSourceData);
                // The folder's MailFolderType selects a row in tsMailFolderTypes, whose
                // BusinessTask and BusinessTaskFullName columns are passed to CreateObject.
                // gsStr2Sql turns the type name into an SQL literal for the WHERE clause.
                rsProvider = DataMethods.grsGetDBRecordsetGlobalCache(oClientInfo, "BusinessTask,BusinessTaskFullName",
                    "tsMailFolderTypes", "MailFolderTypeName=" + DataTools.gsStr2Sql(sMailFolderType),
                    "", "", wfEnumDataSources.wfDataSourceData);
                // An unknown folder type returns false without a system event or error task; the
                // recordset is closed first.
                if (rsProvider.EOF)
                {
                    rsProvider.Close();
                    return false;
                }
                {
                    try
                    {
                        // The created object must be an IMailFolder. A failed cast ends up in the
                        // same catch as a failed creation, so both are reported as the provider
                        // not being creatable.
                        oMailProvider = (dorrador.Sys.Email.IMailFolder)BasicFunctions.CreateObject(rsProvider.get_Fields("BusinessTask").sValue, rsProvider.get_Fields("BusinessTaskFullName").sValue);
                    }
                    catch (Exception e)
                    {
                        rsProvider.Close();
                        oClientInfo.LogSysEvent(Dictionary.gsTranslate(oClientInfo, "MailProvider kann nicht erzeugt werden:") + e.Message);
                        return false;
                    }
                }
                // Every path out of the lookup closes the recordset before the provider runs.
                rsProvider.Close();
                //MailProvider ausführen

                try
                {
                    // The provider receives the loaded folder properties and both delete flags. A
                    // false return opens or extends this folder's error log, while success closes
                    // the newest log entry's task through gbClearMailErrorLog.
                    if (oMailProvider.gbGetMail(oClientInfo, oFolderProperties, bDelete, bDeleteExistingMails) == false)
                    {
                        string sError = Dictionary.gsTranslate(oClientInfo, "Fehler beim Übertragen der E-Mails (FolderID:$1$):");
                        // The $1$ placeholder in the translated text is replaced with the folder
                        // ID, so folder 12 puts 12 into the message.
                        sError = StringFunctions.Replace(sError, "$1$", lMailFolderID);
                        // This message becomes the task text of a new error task and, cut to 255
                        // characters, the ErrMessage of a new log row.
                        gbAddMailErrorLog(oClientInfo, lMailFolderID, sError);
                        return false;
                    }
                    else
                    {
                        gbClearMailErrorLog(oClientInfo, lMailFolderID);
                    }
                }
                catch (Exception e)
                {
                    // An exception from the provider goes both to the client's error collection
                    // and to the mail error log, using the full exception text including its stack
                    // trace.
                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, e.ToString()), "", wfEnumErrorTypes.wfErrorTypeError, 0);
                    gbAddMailErrorLog(oClientInfo, lMailFolderID, e.ToString());
                    return false;
                }

                return true;
            }


            /// <summary>
            /// Passing null for sTaskDesc makes the four-argument overload build its default
            /// description naming the folder.
            /// </summary>
            public static bool gbAddMailErrorLog(ClientInfo oClientInfo, int lFolderID, string sErrMessage)
            {
                return gbAddMailErrorLog(oClientInfo, lFolderID, sErrMessage, null);
            }


            /// <summary>
            /// Records a fetch failure as a task for the folder's owner plus a row in
            /// tdMailFolderErrorLog. The newest log row (by ErrorStart) is reused while its task
            /// still loads and is not done; in that case only the task's due date and the row's
            /// ErrorEnd move to now. Otherwise a new task and a new row are created, so consecutive
            /// failures share one task and one row. A folder ID with no tdMailFolders row returns
            /// false, and so does any exception.
            /// </summary>
            public static bool gbAddMailErrorLog(ClientInfo oClientInfo, int lFolderID, string sErrMessage, string sTaskDesc)
            {
                int lTaskID = 0;
                int lLogID = 0;
                string sSql;
                Recordset rsTask;
                string sAdmin;
                // One Task instance serves both for checking the linked task and for creating or
                // updating it below.
                Task oTask = new Task();
                string sOwner;
                string sFolderName;

                try
                {
                    //lese "Admin" (Enthält als Wert den Benutzernamen des Administrator-Accounts)
                    sAdmin = gsGetAdminUser(oClientInfo);
                    // When no admin user is configured, the literal 'Shop' becomes the creator
                    // name and the final owner fallback.
                    if (sAdmin.bIsNullOrEmpty())
                        sAdmin = "Shop";

                    //lese "Owner" des Ordners
                    rsTask = DataMethods.grsGetDBRecordset(oClientInfo, "Owner,MailFolderName", "tdMailFolders", "MailFolderID=" + lFolderID, "", "", wfEnumDataSources.wfDataSourceData);
                    // Returns false before any task or log row is written when the folder row does
                    // not exist.
                    if (rsTask.EOF)
                        return false;
                    sOwner = rsTask.get_Item("Owner").sValue;
                    sFolderName = rsTask.get_Item("MailFolderName").sValue;

                    //Falls als Owner "*" im Ordner hinterlegt ist, wird der Wert "ResponsibleTasksUser" aus der MailDefaultProperty-Tabelle 
                    //gelesen. Ist hier leer oder existiert der Eintrag nicht wird der "Admin" gesetzt.
                    if (sOwner == "*")
                    {
                        // A folder owned by '*' has no single owner, so the task goes to the
                        // ResponsibleTasksUser default property. If that property is empty, the
                        // task goes to the admin name.
                        sOwner = DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "UserID='ALL' AND PropertyName='ResponsibleTasksUser'", "", wfEnumDataSources.wfDataSourceData);
                        if (string.IsNullOrEmpty(sOwner))
                            sOwner = sAdmin;
                    }

                    //letzter offener Eintrag im Log
                    rsTask = DataMethods.grsGetDBRecordset(oClientInfo, "TOP 1 LogID,TaskID", "tdMailFolderErrorLog", "FolderID=" + lFolderID, "", "ErrorStart desc", wfEnumDataSources.wfDataSourceData);
                    // TOP 1 with ErrorStart descending means only the newest row for the folder is
                    // considered, and an older row is never reopened. With no row, both IDs stay
                    // 0.
                    if (rsTask.EOF)
                        lLogID = 0;
                    else
                    {
                        lLogID = rsTask.get_Item("LogID").lValue;
                        lTaskID = rsTask.get_Item("TaskID").lValue;
                    }

                    //Prüfe ob verlinkte Aufgabe bereits als erledigt markiert wurde.
                    if (lTaskID != 0)
                    {
                        // A log row counts as open only while its task loads and is not TaskDone.
                        // A done or missing task resets both IDs, so a fresh task and a fresh row
                        // follow. A row whose TaskID is 0 keeps its LogID and is later updated
                        // with the newly created task.
                        if (oTask.gbLoad(oClientInfo, lTaskID))
                        {
                            if (oTask.oMember.get_bProp("TaskDone", false) == true)
                            {
                                // Clearing lLogID as well makes sure the finished task's row is
                                // not extended. A new row with a new ErrorStart is inserted
                                // instead.
                                lTaskID = 0;
                                lLogID = 0;
                            }
                        }
                        else
                        {
                            lTaskID = 0;
                            lLogID = 0;
                        }
                    }

                    //Error-Task erzeugen, falls keine vorhanden.
                    if (lTaskID == 0)
                    {
                        // When the caller gives no description, a default one naming the folder is
                        // built. The task then also gets TaskCommand 'MailFolders;<id>' (for
                        // folder 7: 'MailFolders;7') and TaskType 2. A description supplied by the
                        // caller gets neither property.
                        oTask.gbNew(oClientInfo);
                        if (string.IsNullOrEmpty(sTaskDesc))
                        {
                            sTaskDesc = Dictionary.gsTranslate(oClientInfo, "Das Postfach '$1$' kann nicht abgerufen werden");
                            sTaskDesc = StringFunctions.Replace(sTaskDesc, "$1$", sFolderName);
                            oTask.oMember.set_Prop("TaskCommand", "MailFolders;" + lFolderID.ToString());
                            oTask.oMember.set_Prop("TaskType", 2);
                        }

                        // Task date and due date are both set to now, and the error message
                        // becomes the task text. The ID returned by glSave is the one stored in
                        // the log row.
                        oTask.oMember.set_Prop("TaskDesc", Dictionary.gsTranslate(oClientInfo, sTaskDesc));
                        oTask.oMember.set_Prop("UserName", sOwner);
                        oTask.oMember.set_Prop("CreatorName", sAdmin);
                        oTask.oMember.set_Prop("TaskDate", DateTime.Now);
                        oTask.oMember.set_Prop("TaskDueDate", DateTime.Now);
                        oTask.oMember.set_Prop("TaskText", sErrMessage);
                        lTaskID = oTask.glSave(oClientInfo, false, false);
                    }
                    else
                    {
                        //Falls bereits vorhanden lade Aufgabe und aktualisiere Termin 
                        oTask.gbLoad(oClientInfo, lTaskID);
                        // For an existing task only the due date is refreshed; its description and
                        // text keep the message of the first failure.
                        oTask.oMember.set_Prop("TaskDueDate", DateTime.Now);
                        // The ID returned by glSave replaces lTaskID, so the log row below stores
                        // whatever the save reports.
                        lTaskID = oTask.glSave(oClientInfo, false, false);
                    }

                    //Log-Info erzeugen.
                    //Falls eine ofene Log-Info vorhanden ist, wird diese aktualisiert (ErrorEnd), ansonsten wird ein neuer Log-Eintrag erzeugt.
                    if (lLogID == 0)
                    {
                        // A new row takes the next record ID, and ErrorStart and ErrorEnd get the
                        // same timestamp. Later failures move only ErrorEnd, so ErrorStart marks
                        // when the run of failures began.
                        lLogID = RecordID.glGetNextRecordID(oClientInfo, "tdMailFolderErrorLog");
                        sSql = "INSERT tdMailFolderErrorLog(LogID,FolderID,ErrMessage,TaskID,ErrorStart,ErrorEnd) VALUES($1$,$2$,$3$,$4$,$5$,$6$)";
                        sSql = StringFunctions.Replace(sSql, "$1$", lLogID);
                        sSql = StringFunctions.Replace(sSql, "$2$", lFolderID);
                        // Only the first 255 characters of the message are kept, so long texts
                        // such as exception dumps are cut before quoting.
                        sSql = StringFunctions.Replace(sSql, "$3$", DataTools.gsStr2Sql(StringFunctions.Left(sErrMessage, 255)));
                        sSql = StringFunctions.Replace(sSql, "$4$", lTaskID);
                        sSql = StringFunctions.Replace(sSql, "$5$", DataTools.gsDateTime2Sql(DateTime.Now));
                        sSql = StringFunctions.Replace(sSql, "$6$", DataTools.gsDateTime2Sql(DateTime.Now));
                        DataMethods2.glDBExecute(oClientInfo, sSql);
                    }
                    else
                    {
                        // For an existing row, ErrorEnd moves to now and TaskID is written again.
                        // The rewrite matters when the row had TaskID 0 and a task was just
                        // created for it.
                        sSql = "ErrorEnd=" + DataTools.gsDateTime2Sql(DateTime.Now) + ",TaskID=" + lTaskID;
                        DataMethods2.glDBUpdate(oClientInfo, "tdMailFolderErrorLog", sSql, "LogID=" + lLogID.ToString());
                    }

                    return true;
                }
                catch (Exception)
                {
                    // Any failure inside the block, database errors included, is reported to the
                    // caller only as false.
                    return false;
                }
            }


            /// <summary>
            /// Runs after a successful fetch. It takes the newest log row for the folder, whether
            /// or not its task is already done. The MailTasksDone default property decides the
            /// task's fate: 1 deletes it, and any other value marks it done, including a missing
            /// entry that defaults to 0. The log row itself is left unchanged. Always returns true.
            /// </summary>
            public static bool gbClearMailErrorLog(ClientInfo oClientInfo, int lFolderID)
            {
                Recordset rs;
                int lTaskID;
                int lTaskDone;
                Task oTask = new Task();

                //lese letze offene Error-Info.
                rs = DataMethods.grsGetDBRecordset(oClientInfo, "TOP 1 *", "tdMailFolderErrorLog", "FolderID=" + lFolderID, "", "ErrorStart desc", wfEnumDataSources.wfDataSourceData);
                // With no log row there is nothing to close, but the auto-synchron reset below
                // still runs.
                if (!rs.EOF)
                {
                    //Admin-Einstellung lesen ob Aufgabe gelöscht oder als erledigt markiert werden soll
                    lTaskID = rs.get_Item("TaskID").lValue;
                    if (lTaskID != 0)
                    {
                        lTaskDone = DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "UserID = 'ALL' AND PropertyName='MailTasksDone'", 0, wfEnumDataSources.wfDataSourceData);
                        // A task that no longer loads is skipped without an error.
                        if (oTask.gbLoad(oClientInfo, lTaskID))
                        {
                            if (lTaskDone == 1)
                                oTask.gbDel();
                            else
                                oTask.gbSetTaskDone(oClientInfo);
                        }
                    }
                }

                //Reset Auto-Synchron
                if (FolderFunctions.gbGetMailFolderProperty(oClientInfo, lFolderID, "AutoSynchronReset"))
                {
                    // When AutoSynchronReset is set, AutoSynchron is written as -1 and the reset
                    // flag is cleared. Later successful fetches therefore leave AutoSynchron alone
                    // until the flag is set again.
                    FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "AutoSynchron", "-1");
                    FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "AutoSynchronReset", "0");
                }

                return true;
            }


            /// <summary>
            /// Starts a mail search. The session is looked up by client ID and app name. If none is
            /// found, the search runs synchronously on the caller's ClientInfo. Otherwise it is
            /// queued on the thread pool with the looked-up ClientInfo, whose sAppPath is first
            /// replaced by the caller's, and this method returns at once. Returns false only when
            /// this setup throws; errors inside the search never reach the caller.
            /// </summary>
            public static bool gbStartSearchMails(ClientInfo oClientInfo, DynamicObject oProps)
            {
                try
                {
                    //Thread fo SearchFunktion initialisieren
                    ClientInfo oConnectedClient; // param1: ClientInfo

                    oConnectedClient = ClientLogin.goGetClientInfo(oClientInfo.sClientID, oClientInfo.sAppName);
                    if (oConnectedClient == null)
                    {
                        object[] args = { oClientInfo, oProps };
                        _gbSearchMails(args);
                    }
                    else
                    {
                        oConnectedClient.sAppPath = oClientInfo.sAppPath;
                        object[] args = { oConnectedClient, oProps };

                        // The two-element array is what _gbSearchMails expects: index 0 is read as
                        // the ClientInfo and index 1 as the search properties.
                        System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(_gbSearchMails), args);
                    }
                }
                catch (Exception)
                {
                    return false;
                }
                return true;
            }
            /// <summary>
            /// Worker for gbStartSearchMails. It waits briefly for a previous search to report
            /// ready and clears the user's old results. It then builds a WHERE clause over
            /// tdMailInfos from the search properties, loads each candidate mail, checks its body
            /// text and inserts the accepted MailIDs. The finally block sets SearchMailReady to -1
            /// on every exit, and SearchMailStop set to -1 ends the loop early.
            /// </summary>
            private static void _gbSearchMails(object args)
            {
                ClientInfo oClientInfo = null;
                DynamicObject oProps = null;
                try
                {
                    Array oParameter;
                    int lReturn;
                    int lFolderID;
                    string sMailBody;
                    string sMailSubject;
                    string sMailAddressFrom;
                    string sMailAddressTo;
                    string sMailAddressCC;
                    string sMailAddressBCC;
                    DateTime dtMailDateFrom;
                    DateTime dtMailDateTo;
                    DateTime dtReceivedDateFrom;
                    DateTime dtReceivedDateTo;
                    string sMailAttributeClause;
                    Recordset rsMails;
                    QueryParams oParams;
                    string sSql;
                    int lCounter;
                    //Thread fo SearchFunktion initialisieren
                    oParameter = (Array)args;
                    // param1: ClientInfo
                    oClientInfo = (ClientInfo)oParameter.GetValue(0);
                    //Searchprops
                    oProps = (DynamicObject)oParameter.GetValue(1);

                    // Missing properties default to 0, empty strings or a DateTime of zero ticks.
                    // String filters are skipped when empty, and date filters are skipped when
                    // equal to DataTypeFunctions.dtNull.
                    lFolderID = oProps.get_lProp("FolderID", 0);
                    sMailBody = oProps.get_sProp("MailBodyClause", "");
                    sMailSubject = oProps.get_sProp("MailSubjectClause", "");
                    sMailAddressFrom = oProps.get_sProp("MailAddressFrom", "");
                    sMailAddressTo = oProps.get_sProp("MailAddressTo", "");
                    sMailAddressCC = oProps.get_sProp("MailAddressCC", "");
                    sMailAddressBCC = oProps.get_sProp("MailAddressBCC", "");
                    dtMailDateFrom = oProps.get_dtProp("MailDateFrom", new DateTime(0L));
                    dtMailDateTo = oProps.get_dtProp("MailDateTo", new DateTime(0L));
                    dtReceivedDateFrom = oProps.get_dtProp("ReceivedDateFrom", new DateTime(0L));
                    dtReceivedDateTo = oProps.get_dtProp("ReceivedDateTo", new DateTime(0L));
                    sMailAttributeClause = oProps.get_sProp("AttributeClause", "");

                    int iWaiting = 0;

                    // A previous search signals completion by setting SearchMailReady to -1. This
                    // loop checks at most three more times with 250 ms pauses, about 750 ms in
                    // all, and then continues whether or not that search has finished.
                    lReturn = ClientValues.glGetClientValue(oClientInfo, "SearchMailReady" + oClientInfo.oClientProperties.sCurrentUser, 0);
                    while (lReturn != -1 && iWaiting < 3)
                    {
                        System.Threading.Thread.Sleep(250);
                        iWaiting++;
                        lReturn = ClientValues.glGetClientValue(oClientInfo, "SearchMailReady" + oClientInfo.oClientProperties.sCurrentUser, 0);
                    }


                    // Results of earlier searches for this user are deleted before anything else,
                    // including when the folder ID is 0.
                    DataMethods2.glDBDelete(oClientInfo, "tsTempMailSearchResults", "UserInitials=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser));

                    //Wenn der Folder 0 ist kein Suchergebnis verfuegbar.
                    if (lFolderID == 0)
                    {
                        // Folder ID 0 leaves this user's result table empty and signals ready at
                        // once.
                        ClientValues.gbSetClientValue(oClientInfo, "SearchMailReady" + oClientInfo.oClientProperties.sCurrentUser, -1);
                        return;
                    }

                    //Suche starten
                    //Search-WHERE erzeugen
                    StringBuilder sbSearch = new StringBuilder();

                    // Folder ID -501 searches every folder whose Owner is the current user or '*'.
                    // Each ID is added with a trailing comma and the last comma is then removed,
                    // so folders 3 and 8 give 'FolderID IN (3,8)'. With no folders the condition
                    // is '1=0', which matches nothing.
                    if (lFolderID == -501)
                    {
                        string sFolderIDs = String.Empty;
                        Recordset rsFolders = DataMethods.grsGetDBRecordset(oClientInfo, "MailFolderID, MailFolderName", "tdMailFolders",
                            "Owner=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) + " OR Owner='*'",
                            "", "MailFolderName", wfEnumDataSources.wfDataSourceData);
                        while (!rsFolders.EOF)
                        {
                            sFolderIDs = sFolderIDs + rsFolders.get_Fields("MailFolderID").sValue + ",";
                            rsFolders.MoveNext();
                        }
                        if (sFolderIDs != String.Empty)
                        {
                            sFolderIDs = sFolderIDs.Remove(sFolderIDs.Length - 1);
                            sbSearch.Append("FolderID IN (" + sFolderIDs + ")");
                        }
                        else
                            sbSearch.Append("1=0");
                    }
                    else if (lFolderID == -502)
                    {
                        // Folder ID -502 also includes folders reached through tsSecItemApprovals
                        // rows for EntityID 9800 and the current user. It covers owned folders,
                        // folders with Permission 1 or 3, and '*' folders unless the user's
                        // Permission is 2. The left join plus the IS NULL test keeps '*' folders
                        // that have no approval row.
                        StringBuilder sbSql = new StringBuilder("SELECT distinct MailFolderID,MailFolderName ");
                        sbSql.Append("FROM tdMailFolders f left join tsSecItemApprovals a ");
                        sbSql.Append("on a.ItemID=f.MailFolderID and a.EntityID=9800 and a.UserName=@CurrUser ");
                        sbSql.Append("where Owner=@CurrUser OR a.Permission IN (1,3) OR (Owner='*' AND (a.Permission<>2 OR a.Permission IS NULL))");
                        sbSql.Append("Order by MailFolderName");

                        // The current user name is bound once as @CurrUser, which the statement
                        // uses twice.
                        QueryParams oQparams = new QueryParams("CurrUser", oClientInfo.oClientProperties.sCurrentUser);

                        string sFolderIDs = String.Empty;

                        FastRecordset rsFolders = DataMethods.gfrsGetFastRecordsetDirectPQ(oClientInfo, sbSql.ToString(), oQparams);

                        while (!rsFolders.EOF)
                        {
                            // Column 0 is MailFolderID, the first column in the SELECT list; the
                            // same trailing-comma handling as above follows.
                            sFolderIDs = sFolderIDs + rsFolders.get_Fields(0).sValue + ",";
                            rsFolders.MoveNext();
                        }
                        if (sFolderIDs != String.Empty)
                        {
                            sFolderIDs = sFolderIDs.Remove(sFolderIDs.Length - 1);
                            sbSearch.Append("FolderID IN (" + sFolderIDs + ")");
                        }
                        else
                            sbSearch.Append("1=0");
                    }
                    else
                        sbSearch.Append("FolderID=" + lFolderID);

                    // Every further filter is appended with a leading AND, so the folder condition
                    // must come first. The subject filter is a contains match: the text is wrapped
                    // in % wildcards before quoting.
                    if (sMailSubject.bIsNotNullOrEmpty())
                        sbSearch.Append(" AND Subject like " + DataTools.gsStr2Sql("%" + sMailSubject + "%"));

                    if (dtMailDateFrom != DataTypeFunctions.dtNull)
                        sbSearch.Append(" AND MailDate >= " + DataTools.gsDate2Sql(dtMailDateFrom));

                    // Upper date bounds include the whole given day: one day is added and compared
                    // with <. A To date of day D therefore yields MailDate < D+1.
                    if (dtMailDateTo != DataTypeFunctions.dtNull)
                        sbSearch.Append(" AND MailDate < " + DataTools.gsDate2Sql(DataTypeFunctions.DateAdd("d", 1, dtMailDateTo)));

                    if (dtReceivedDateFrom != DataTypeFunctions.dtNull)
                        sbSearch.Append(" AND ReceivedDate >= " + DataTools.gsDate2Sql(dtReceivedDateFrom));

                    if (dtReceivedDateTo != DataTypeFunctions.dtNull)
                        sbSearch.Append(" AND ReceivedDate < " + DataTools.gsDate2Sql(DataTypeFunctions.DateAdd("d", 1, dtReceivedDateTo)));

                    // The attribute clause is appended exactly as given, so it must already be a
                    // complete SQL condition over tdMailInfos.
                    if (sMailAttributeClause.bIsNotNullOrEmpty())
                        sbSearch.Append(" AND " + sMailAttributeClause);

                    //Adressfelder ermitteln
                    //Absender
                    if (sMailAddressFrom.bIsNotNullOrEmpty())
                    {
                        // The sender filter matches when some tdMailAddresses row of the mail with
                        // Addresstype 0 fits one of five alternatives. These are: the e-mail text;
                        // the alias, only when no address, contact or list ID is set; the address
                        // Matchcode when only AddressID is set; the contact Matchcode when
                        // AddressID and SalesContactID are set; and the mailing list description
                        // when only MailingListID is set.
                        sbSearch.Append(" AND EXISTS (select MailID from tdMailAddresses as ma WHERE ");
                        sbSearch.Append(" ma.MailID=tdMailInfos.MailID and ma.Addresstype=0 ");
                        //Suche nach eintrag in Adresse oder wenn keine KontaktID dann in Addresse oder Emailadresse
                        sbSearch.Append(" and (");
                        sbSearch.Append("ma.AddressEMAil like " + DataTools.gsStr2Sql("%" + sMailAddressFrom + "%"));
                        sbSearch.Append(" or (ma.AddressAlias like " + DataTools.gsStr2Sql("%" + sMailAddressFrom + "%") + " and ma.AddressID=0 and ma.SalesContactID=0 and ma.MailingListID=0)");
                        sbSearch.Append(" or (");
                        sbSearch.Append(" exists (SELECT AddressID FROM tdAddresses where ma.AddressID = tdAddresses.AddressID and tdAddresses.Matchcode like " + DataTools.gsStr2Sql("%" + sMailAddressFrom + "%") + ")");
                        sbSearch.Append(" and ma.AddressID<>0 and ma.SalesContactID=0 and ma.MailingListID=0");
                        sbSearch.Append(")");
                        sbSearch.Append(" or (");
                        sbSearch.Append(" exists (SELECT AddressID FROM tdContacts where ma.AddressID = tdContacts.AddressID and ma.SalesContactID = tdContacts.ContactID and tdContacts.Matchcode like " + DataTools.gsStr2Sql("%" + sMailAddressFrom + "%") + ")");
                        sbSearch.Append(" and ma.AddressID<>0 and ma.SalesContactID<>0 and ma.MailingListID=0");
                        sbSearch.Append(")");
                        sbSearch.Append(" or (");
                        sbSearch.Append(" exists (SELECT MailingListID FROM tdMailingLists where ma.MailingListID = tdMailingLists.MailingListID and tdMailingLists.MailingListDesc like " + DataTools.gsStr2Sql("%" + sMailAddressFrom + "%") + ")");
                        sbSearch.Append(" and ma.AddressID=0 and ma.SalesContactID=0 and ma.MailingListID<>0");
                        sbSearch.Append(")");
                        sbSearch.Append(")");
                        sbSearch.Append(")");
                    }

                    //Empfänger
                    if (sMailAddressTo.bIsNotNullOrEmpty())
                    {
                        // Same structure as the sender filter, applied to Addresstype 1 rows and
                        // fed by MailAddressTo.
                        sbSearch.Append(" AND EXISTS (select MailID from tdMailAddresses as ma WHERE ");
                        sbSearch.Append(" ma.MailID=tdMailInfos.MailID and ma.Addresstype=1 ");
                        //Suche nach eintrag in Adresse oder wenn keine KontaktID dann in Addresse oder Emailadresse
                        sbSearch.Append(" and (");
                        sbSearch.Append("ma.AddressEMAil like " + DataTools.gsStr2Sql("%" + sMailAddressTo + "%"));
                        sbSearch.Append(" or (ma.AddressAlias like " + DataTools.gsStr2Sql("%" + sMailAddressTo + "%") + " and ma.AddressID=0 and ma.SalesContactID=0 and ma.MailingListID=0)");
                        sbSearch.Append(" or (");
                        sbSearch.Append(" exists (SELECT AddressID FROM tdAddresses where ma.AddressID = tdAddresses.AddressID and tdAddresses.Matchcode like " + DataTools.gsStr2Sql("%" + sMailAddressTo + "%") + ")");
                        sbSearch.Append(" and ma.AddressID<>0 and ma.SalesContactID=0 and ma.MailingListID=0");
                        sbSearch.Append(")");
                        sbSearch.Append(" or (");
                        sbSearch.Append("exists (SELECT AddressID FROM tdContacts where ma.AddressID = tdContacts.AddressID and ma.SalesContactID = tdContacts.ContactID and tdContacts.Matchcode like " + DataTools.gsStr2Sql("%" + sMailAddressTo + "%") + ")");
                        sbSearch.Append(" and ma.AddressID<>0 and ma.SalesContactID<>0 and ma.MailingListID=0");
                        sbSearch.Append(")");
                        sbSearch.Append(" or (");
                        sbSearch.Append("exists (SELECT MailingListID FROM tdMailingLists where ma.MailingListID = tdMailingLists.MailingListID and tdMailingLists.MailingListDesc like " + DataTools.gsStr2Sql("%" + sMailAddressTo + "%") + ")");
                        sbSearch.Append(" and ma.AddressID=0 and ma.SalesContactID=0 and ma.MailingListID<>0");
                        sbSearch.Append(")");
                        sbSearch.Append(")");
                        sbSearch.Append(")");
                    }

                    //CC
                    if (sMailAddressCC.bIsNotNullOrEmpty())
                    {
                        // Same structure applied to Addresstype 2 rows and fed by MailAddressCC.
                        sbSearch.Append(" AND EXISTS (select MailID from tdMailAddresses as ma WHERE ");
                        sbSearch.Append(" ma.MailID=tdMailInfos.MailID and ma.Addresstype=2 ");
                        //Suche nach eintrag in Adresse oder wenn keine KontaktID dann in Addresse oder Emailadresse
                        sbSearch.Append(" and (");
                        sbSearch.Append("ma.AddressEMAil like " + DataTools.gsStr2Sql("%" + sMailAddressCC + "%"));
                        sbSearch.Append(" or (ma.AddressAlias like " + DataTools.gsStr2Sql("%" + sMailAddressCC + "%") + " and ma.AddressID=0 and ma.SalesContactID=0 and ma.MailingListID=0)");
                        sbSearch.Append(" or (");
                        sbSearch.Append(" exists (SELECT AddressID FROM tdAddresses where ma.AddressID = tdAddresses.AddressID and tdAddresses.Matchcode like " + DataTools.gsStr2Sql("%" + sMailAddressCC + "%") + ")");
                        sbSearch.Append(" and ma.AddressID<>0 and ma.SalesContactID=0 and ma.MailingListID=0");
                        sbSearch.Append(")");
                        sbSearch.Append(" or (");
                        sbSearch.Append("exists (SELECT AddressID FROM tdContacts where ma.AddressID = tdContacts.AddressID and ma.SalesContactID = tdContacts.ContactID and tdContacts.Matchcode like " + DataTools.gsStr2Sql("%" + sMailAddressCC + "%") + ")");
                        sbSearch.Append(" and ma.AddressID<>0 and ma.SalesContactID<>0 and ma.MailingListID=0");
                        sbSearch.Append(")");
                        sbSearch.Append(" or (");
                        sbSearch.Append("exists (SELECT MailingListID FROM tdMailingLists where ma.MailingListID = tdMailingLists.MailingListID and tdMailingLists.MailingListDesc like " + DataTools.gsStr2Sql("%" + sMailAddressCC + "%") + ")");
                        sbSearch.Append(" and ma.AddressID=0 and ma.SalesContactID=0 and ma.MailingListID<>0");
                        sbSearch.Append(")");
                        sbSearch.Append(")");
                        sbSearch.Append(")");
                    }

                    //BCC
                    if (sMailAddressBCC.bIsNotNullOrEmpty())
                    {
                        // Same structure applied to Addresstype 3 rows and fed by MailAddressBCC.
                        // Each filled address field adds its own EXISTS, so every given field must
                        // match.
                        sbSearch.Append(" AND EXISTS (select MailID from tdMailAddresses as ma WHERE ");
                        sbSearch.Append(" ma.MailID=tdMailInfos.MailID and ma.Addresstype=3 ");
                        //Suche nach eintrag in Adresse oder wenn keine KontaktID dann in Addresse oder Emailadresse
                        sbSearch.Append(" and (");
                        sbSearch.Append("ma.AddressEMAil like " + DataTools.gsStr2Sql("%" + sMailAddressBCC + "%"));
                        sbSearch.Append(" or (ma.AddressAlias like " + DataTools.gsStr2Sql("%" + sMailAddressBCC + "%") + " and ma.AddressID=0 and ma.SalesContactID=0 and ma.MailingListID=0)");
                        sbSearch.Append(" or (");
                        sbSearch.Append(" exists (SELECT AddressID FROM tdAddresses where ma.AddressID = tdAddresses.AddressID and tdAddresses.Matchcode like " + DataTools.gsStr2Sql("%" + sMailAddressBCC + "%") + ")");
                        sbSearch.Append(" and ma.AddressID<>0 and ma.SalesContactID=0 and ma.MailingListID=0");
                        sbSearch.Append(")");
                        sbSearch.Append(" or (");
                        sbSearch.Append("exists (SELECT AddressID FROM tdContacts where ma.AddressID = tdContacts.AddressID and ma.SalesContactID = tdContacts.ContactID and tdContacts.Matchcode like " + DataTools.gsStr2Sql("%" + sMailAddressBCC + "%") + ")");
                        sbSearch.Append(" and ma.AddressID<>0 and ma.SalesContactID<>0 and ma.MailingListID=0");
                        sbSearch.Append(")");
                        sbSearch.Append(" or (");
                        sbSearch.Append("exists (SELECT MailingListID FROM tdMailingLists where ma.MailingListID = tdMailingLists.MailingListID and tdMailingLists.MailingListDesc like " + DataTools.gsStr2Sql("%" + sMailAddressBCC + "%") + ")");
                        sbSearch.Append(" and ma.AddressID=0 and ma.SalesContactID=0 and ma.MailingListID<>0");
                        sbSearch.Append(")");
                        sbSearch.Append(")");
                        sbSearch.Append(")");
                    }

                    //Datensätze ermitteln 
                    rsMails = DataMethods.grsGetDBRecordset(oClientInfo, "MailID", "tdMailInfos", sbSearch.ToString(), "",
                    "MailID Desc", wfEnumDataSources.wfDataSourceData);

                    // One QueryParams object serves all inserts. @Owner is bound once, and MailID
                    // is supplied through AddParamInt for each accepted mail.
                    oParams = new QueryParams("Owner", oClientInfo.oClientProperties.sCurrentUser);
                    sSql = "INSERT tsTempMailSearchResults(UserInitials,MailID) VALUES(@Owner,@MailID)";

                    lCounter = 0;
                    // Candidates are ordered by MailID descending, so the highest IDs are checked
                    // first and the cap below keeps the highest-numbered matches.
                    while (rsMails.EOF == false)
                    {
                        // SearchMailStop is read before every mail. A value of -1 ends the search
                        // and keeps the rows already inserted.
                        lReturn = ClientValues.glGetClientValue(oClientInfo, "SearchMailStop" + oClientInfo.oClientProperties.sCurrentUser, 0);

                        if (lReturn == -1)
                        {
                            ClientValues.gbSetClientValue(oClientInfo, "SearchMailReady" + oClientInfo.oClientProperties.sCurrentUser, -1);
                            return;
                        }

                        bool blOk = false;
                        EMail oMail = new EMail();
                        // A mail whose info fails to load is skipped. Without a body filter, every
                        // loaded mail is accepted. Otherwise the plain-text part is searched,
                        // falling back to the HTML part converted to plain text when there is no
                        // plain part.
                        if (oMail.gbLoadInfo(oClientInfo, rsMails.get_Item("MailID").lValue))
                        {
                            if (sMailBody.bIsNotNullOrEmpty())
                            {
                                string sMailBodyText = oMail.sContentBody("text/plain");
                                if (sMailBodyText.bIsNullOrEmpty())
                                {
                                    sMailBodyText = oMail.sContentBody("text/html");
                                    sMailBodyText = StringFunctions.gsConvertHTML2Plain(sMailBodyText);
                                }
                                // Only a positive InStr result counts as a match; anything else
                                // rejects the mail.
                                if (StringFunctions.InStr(0, sMailBodyText, sMailBody, false) > 0)
                                    blOk = true;
                                else
                                    blOk = false;
                            }
                            else
                                blOk = true;

                        }
                        else
                            blOk = false;

                        if (blOk == true)
                        {
                            oParams.AddParamInt("MailID", rsMails.get_Item("MailID").lValue);
                            
                            // An insert that throws is ignored and does not count toward the
                            // limit.
                            try
                            {
                                DataMethods2.glDBExecutePQ(oClientInfo, sSql, oParams);
                                lCounter++;
                            }
                            catch (Exception) { }
                        }

                        // The thread yields whenever the counter is a multiple of 50. Because the
                        // counter grows only on successful inserts, it also yields for each
                        // rejected mail while the count stays at such a multiple, including 0.
                        if (lCounter % 50 == 0) System.Threading.Thread.Yield();

                        // At most 500 results are stored: the 500th successful insert brings the
                        // counter to 500 and ends the search.
                        if (lCounter > 499)
                        {
                            ClientValues.gbSetClientValue(oClientInfo, "SearchMailReady" + oClientInfo.oClientProperties.sCurrentUser, -1);
                            return;
                        }
                        rsMails.MoveNext();
                    }
                }
                catch (Exception e)
                {
                    // Errors are logged as system events; the finally block below still sets
                    // SearchMailReady, so a waiting caller is released after a failure as well.
                    oClientInfo.LogSysEvent(Dictionary.gsTranslate(oClientInfo, "Fehler bei der E-Mail-Suche:") + e.Message);
                }
                finally
                {
                    // The early returns set this value themselves too, so it is written twice on
                    // those paths, which does no harm.
                    ClientValues.gbSetClientValue(oClientInfo, "SearchMailReady" + oClientInfo.oClientProperties.sCurrentUser, -1);
                }
            }



            /// <summary>
            /// The gbSaveMail overloads form a chain in which each supplies the next missing
            /// arguments and forwards. The defaults are empty contact fields and document IDs,
            /// normal importance and event ID 0. lMailID and lFolderID are passed by ref at every
            /// level, so values set further down reach the caller.
            /// </summary>
            public static bool gbSaveMail(ClientInfo oClientInfo, ref int lMailID, ref int lFolderID, string sFrom, string sTo, string sCC, string sBCC, string sSubject,
                string sContent, int lContentType, bool bSend)
            {
                return gbSaveMail(oClientInfo, ref lMailID, ref lFolderID, sFrom, sTo, sCC, sBCC, sSubject, sContent, lContentType, bSend, "", "", "", "", "", wfEnumImportance.wfImportanceNormal, 0);
            }
            /// <summary>
            /// Adds the contact description, type, topic and result; the document IDs default to
            /// empty.
            /// </summary>
            public static bool gbSaveMail(ClientInfo oClientInfo, ref int lMailID, ref int lFolderID, string sFrom, string sTo, string sCC, string sBCC, string sSubject,
            string sContent, int lContentType, bool bSend, string sContactDesc, string sContactType, string sContactTopic, string sContactResult)
            {
                return gbSaveMail(oClientInfo, ref lMailID, ref lFolderID, sFrom, sTo, sCC, sBCC, sSubject, sContent, lContentType, bSend, sContactDesc, sContactType, sContactTopic, sContactResult, "", wfEnumImportance.wfImportanceNormal, 0);
            }
            /// <summary>
            /// Adds the document IDs as a single string; importance stays normal.
            /// </summary>
            public static bool gbSaveMail(ClientInfo oClientInfo, ref int lMailID, ref int lFolderID, string sFrom, string sTo, string sCC, string sBCC, string sSubject,
            string sContent, int lContentType, bool bSend, string sContactDesc, string sContactType, string sContactTopic, string sContactResult, string sDocIDs)
            {
                return gbSaveMail(oClientInfo, ref lMailID, ref lFolderID, sFrom, sTo, sCC, sBCC, sSubject, sContent, lContentType, bSend, sContactDesc, sContactType, sContactTopic, sContactResult, sDocIDs, wfEnumImportance.wfImportanceNormal, 0);
            }
            /// <summary>
            /// Adds the importance; the event ID defaults to 0.
            /// </summary>
            public static bool gbSaveMail(ClientInfo oClientInfo, ref int lMailID, ref int lFolderID, string sFrom, string sTo, string sCC, string sBCC, string sSubject,
            string sContent, int lContentType, bool bSend, string sContactDesc, string sContactType, string sContactTopic, string sContactResult, string sDocIDs, wfEnumImportance lPriority)
            {
                return gbSaveMail(oClientInfo, ref lMailID, ref lFolderID, sFrom, sTo, sCC, sBCC, sSubject, sContent, lContentType, bSend, sContactDesc, sContactType, sContactTopic, sContactResult, sDocIDs, lPriority, 0);
            }
            /// <summary>
            /// Adds the event ID and forwards with 0 for the one remaining trailing argument.
            /// </summary>
            public static bool gbSaveMail(ClientInfo oClientInfo, ref int lMailID, ref int lFolderID, string sFrom, string sTo, string sCC, string sBCC, string sSubject,
            string sContent, int lContentType, bool bSend, string sContactDesc, string sContactType, string sContactTopic, string sContactResult, string sDocIDs, wfEnumImportance lPriority, int lEventID)
            {
                return gbSaveMail(oClientInfo, ref lMailID, ref lFolderID, sFrom, sTo, sCC, sBCC, sSubject, sContent, lContentType, bSend, sContactDesc, sContactType, sContactTopic, sContactResult, sDocIDs, lPriority, lEventID, 0);
            }
        }

    }
}
