/*
 * Runs the handlers stored in the tsSysEvents table for one publisher, event name and event type,
 * and reports whether a before or after event may go on. Every public Raise overload fixes the
 * type code as 0, 1 or 2 and passes the call to mbRaiseEvent. The Object variants also pass one
 * object through, but only to handlers that implement the second interface. mbRaiseEvent reads the
 * matching rows in EventIndex order and skips rows whose partner and module are not available. It
 * runs each remaining row as an SQL script, a stored procedure or a created object, and gathers
 * their messages. gbExistsEvent uses the same filter to say whether any usable handler row exists,
 * without running one.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
namespace dorrador.Sys.Main
{
    public class SysEvents
    {
        /// <summary>The EventType column: 0 info, 1 before, 2 after.</summary>
        public enum wfEventType : short { wfInfoEvent = 0, wfBeforeEvent = 1, wfAfterEvent = 2 }

        /// <summary>
        /// Raises an info event with no parameter text and returns the messages the handlers
        /// produced, which is empty when there are none.
        /// </summary>
        public static string gsRaiseInfoEvent(ClientInfo oClientInfo, string sPublisher, string sEventName)
        {
            return gsRaiseInfoEvent(oClientInfo, sPublisher, sEventName, "");
        }

        /// <summary>
        /// The bool from mbRaiseEvent is dropped and only the gathered message text is returned.
        /// After a failing stored procedure, that text is the procedure's translated message.
        /// </summary>
        public static string gsRaiseInfoEvent(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams)
        {
            var sErrorMsg = "";
            mbRaiseEvent(oClientInfo, sPublisher, sEventName, 0, sParams, ref sErrorMsg, null);
            return sErrorMsg;
        }

        public static bool gbRaiseBeforeEvent(ClientInfo oClientInfo, string sPublisher, string sEventName)
        {
            return gbRaiseBeforeEvent(oClientInfo, sPublisher, sEventName, "");
        }

        /// <summary>
        /// Discards the message text, so the caller sees only whether the event may continue.
        /// </summary>
        public static bool gbRaiseBeforeEvent(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams)
        {
            var sErrorMsg = "";
            return gbRaiseBeforeEvent(oClientInfo, sPublisher, sEventName, sParams, ref sErrorMsg);
        }

        /// <summary>
        /// Returns false when a handler asked to stop or a stored procedure reported failure;
        /// sErrorMsg then holds the messages gathered up to that point.
        /// </summary>
        public static bool gbRaiseBeforeEvent(ClientInfo oClientInfo, string sPublisher, string sEventName,
            string sParams, ref string sErrorMsg)
        {
            return mbRaiseEvent(oClientInfo, sPublisher, sEventName, 1, sParams, ref sErrorMsg, null);
        }

        public static bool gbRaiseAfterEvent(ClientInfo oClientInfo, string sPublisher, string sEventName)
        {
            return gbRaiseAfterEvent(oClientInfo, sPublisher, sEventName, "");
        }

        public static bool gbRaiseAfterEvent(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams)
        {
            var sErrorMsg = "";
            return gbRaiseAfterEvent(oClientInfo, sPublisher, sEventName, sParams, ref sErrorMsg);
        }

        /// <summary>
        /// Same contract as the before variant, with type code 2. An after handler can still set
        /// the stop flag and so make this return false.
        /// </summary>
        public static bool gbRaiseAfterEvent(ClientInfo oClientInfo, string sPublisher, string sEventName,
            string sParams, ref string sErrorMsg)
        {
            return mbRaiseEvent(oClientInfo, sPublisher, sEventName, 2, sParams, ref sErrorMsg, null);
        }

        /// <summary>
        /// oParam reaches only handlers of action type DLL2; SQL scripts, stored procedures and
        /// ISysEvents objects never see it.
        /// </summary>
        public static string gsRaiseInfoEventObject(ClientInfo oClientInfo, string sPublisher, string sEventName,
            string sParams, object oParam)
        {
            var sErrorMsg = "";
            mbRaiseEvent(oClientInfo, sPublisher, sEventName, 0, sParams, ref sErrorMsg, oParam);
            return sErrorMsg;
        }

        /// <summary>
        /// Before variant with an object; the message text is discarded and only the continue flag
        /// is returned.
        /// </summary>
        public static bool gbRaiseBeforeEventObject(ClientInfo oClientInfo, string sPublisher, string sEventName,
            string sParams, object oParam)
        {
            var sErrorMsg = "";
            return gbRaiseBeforeEventObject(oClientInfo, sPublisher, sEventName, sParams, oParam, ref sErrorMsg);
        }

        public static bool gbRaiseBeforeEventObject(ClientInfo oClientInfo, string sPublisher, string sEventName,
            string sParams, object oParam, ref string sErrorMsg)
        {
            return mbRaiseEvent(oClientInfo, sPublisher, sEventName, 1, sParams, ref sErrorMsg, oParam);
        }

        public static bool gbRaiseAfterEventObject(ClientInfo oClientInfo, string sPublisher, string sEventName,
            string sParams, object oParam)
        {
            var sErrorMsg = "";
            return gbRaiseAfterEventObject(oClientInfo, sPublisher, sEventName, sParams, oParam, ref sErrorMsg);
        }

        public static bool gbRaiseAfterEventObject(ClientInfo oClientInfo, string sPublisher, string sEventName,
            string sParams, object oParam, ref string sErrorMsg)
        {
            return mbRaiseEvent(oClientInfo, sPublisher, sEventName, 2, sParams, ref sErrorMsg, oParam);
        }

        /// <summary>
        /// Reads only PartnerID and ModuleID of the matching rows, so nothing is executed.
        /// nEventType uses the same 0, 1 and 2 codes as the enum above.
        /// </summary>
        public static bool gbExistsEvent(ClientInfo oClientInfo, string sPublisher, string sEventName,
            short nEventType)
        {
            FastRecordset frsEvent;

            // The query is identical in both branches; only the cache it is read through differs,
            // chosen by whether the global memory cache is switched on.
            if (oClientInfo.oGlobalMemoryCache.bUseCache())
                frsEvent = DataMethods.gfrsGetFastRecordsetGlobalCache(oClientInfo,
                    "PartnerID,ModuleID",
                    "tsSysEvents",
                    "EventPublisher=" + DataTools.gsStr2Sql(sPublisher) +
                    " AND EventName=" + DataTools.gsStr2Sql(sEventName) +
                    " AND EventType=" + nEventType, "", "EventIndex",
                    Data.PublicEnums.wfEnumDataSources.wfDataSourceSystem);
            else
                frsEvent = DataMethods.gfrsGetFastRecordsetCache(oClientInfo,
                    "PartnerID,ModuleID",
                    "tsSysEvents",
                    "EventPublisher=" + DataTools.gsStr2Sql(sPublisher) +
                    " AND EventName=" + DataTools.gsStr2Sql(sEventName) +
                    " AND EventType=" + nEventType, "", "EventIndex",
                    Data.PublicEnums.wfEnumDataSources.wfDataSourceSystem);

            // Stops at the first row whose module is available, so one usable handler is enough
            // for true. Rows for unavailable modules count as absent.
            while (!frsEvent.EOF)
            {
                if (AddInModules.gbModuleAvailable(oClientInfo, frsEvent[0].sValue, frsEvent[1].sValue))
                {
                    frsEvent.Close();
                    return true;
                }

                frsEvent.MoveNext();
            }

            frsEvent.Close();
            return false;
        }

        /// <summary>
        /// Shared core of every Raise overload. nEventType selects the OnInfo, OnBefore or OnAfter
        /// call on object handlers, while SQL scripts and stored procedures run the same way for
        /// all three types. Returns true unless the stop flag was set or a stored procedure failed.
        /// </summary>
        private static bool mbRaiseEvent(ClientInfo oClientInfo, string sPublisher, string sEventName,
            short nEventType, string sParams, ref string sErrorMsg, object oParam)
        {
            string sSQL, sLocalParams, sObject;
            FastRecordset frsEvent;
            bool bStop = false;
            ISysEvents oEvent;
            ISysEvents2 oEvent2;
            var sMsg = "";
            string[] saParam;
            int i;
            clsStoredProc oStoredProc;
            int lSysEventLogTime = 0;
            DateTime dStartTime = DateTime.MinValue;
            bool bIsValid;

            // The field order matters below: 0 is ActionType, 1 ActionCommand, 2
            // BusinessTaskFullName, 3 PartnerID and 4 ModuleID.
            if (oClientInfo.oGlobalMemoryCache.bUseCache())
            {
                frsEvent = DataMethods.gfrsGetFastRecordsetGlobalCache(oClientInfo,
                    "ActionType,ActionCommand,BusinessTaskFullName,PartnerID,ModuleID",
                    "tsSysEvents",
                    "EventPublisher=" + DataTools.gsStr2Sql(sPublisher) +
                    " AND EventName=" + DataTools.gsStr2Sql(sEventName) +
                    " AND EventType=" + nEventType, "", "EventIndex",
                    Data.PublicEnums.wfEnumDataSources.wfDataSourceSystem);

                // The slow-handler threshold is read from the setting only while the cached value
                // is empty, and is then kept in the global cache. The setting's default of "0"
                // turns timing off.
                var sTime = oClientInfo.oGlobalMemoryCache.gsGetValue("wfGlobal", "SysEvents", "Log", "LogTime", "");
                if (string.IsNullOrEmpty(sTime))
                {
                    sTime = Settings.gsGetSetting(oClientInfo, "SysEventLogTimeMilliseconds", "0");
                    oClientInfo.oGlobalMemoryCache.gbSetValue("wfGlobal", "SysEvents", "Log", "LogTime", sTime);
                }

                // Example: a value of 500 logs every handler that takes longer than 500 ms, while
                // 0 skips timing entirely.
                lSysEventLogTime = DataTypeFunctions.glCInt(sTime);
            }
            else
            {
                frsEvent = DataMethods.gfrsGetFastRecordsetCache(oClientInfo,
                    "ActionType,ActionCommand,BusinessTaskFullName,PartnerID,ModuleID",
                    "tsSysEvents",
                    "EventPublisher=" + DataTools.gsStr2Sql(sPublisher) +
                    " AND EventName=" + DataTools.gsStr2Sql(sEventName) +
                    " AND EventType=" + nEventType, "", "EventIndex",
                    Data.PublicEnums.wfEnumDataSources.wfDataSourceSystem);
                // Without the global cache, the threshold is kept in the session cache, so each
                // session reads the setting at most once while the cached value is non-empty.
                var sTime = oClientInfo.oSessionCache.gsGetValue("SysEvents", "Log", "LogTime", "");
                if (string.IsNullOrEmpty(sTime))
                {
                    sTime = Settings.gsGetSetting(oClientInfo, "SysEventLogTimeMilliseconds", "0");
                    oClientInfo.oSessionCache.gbSetValue("SysEvents", "Log", "LogTime", sTime);
                }

                lSysEventLogTime = DataTypeFunctions.glCInt(sTime);
            }

            // Cleared first so the result holds only this call's messages; handler messages are
            // appended below in row order.
            sErrorMsg = "";
            while (!frsEvent.EOF)
            {
                // Rows whose partner and module are not available are skipped entirely, including
                // timing and message gathering.
                if (AddInModules.gbModuleAvailable(oClientInfo, frsEvent[3].sValue, frsEvent[4].sValue))
                {
                    if (lSysEventLogTime != 0) dStartTime = DateTime.Now;

                    switch (frsEvent.get_Fields(0).lValue)
                    {
                        case SysEventActionTypes.wfSysEventActionTypeSqlScript:
                            // ActionCommand holds the script text with positional placeholders
                            // such as $1 and $2.
                            sSQL = frsEvent.get_Fields(1).sValue;

                            sLocalParams = sParams;
                            // Parameters are separated by ';' and replaced by position. Example:
                            // sParams "7;ABC" turns $1 into 7 and $2 into ABC. The values are
                            // inserted as they are, so any quoting has to be in the script.
                            saParam = StringFunctions.Split(sLocalParams, ";");
                            for (i = 1; i <= BasicFunctions.UBound(saParam) + 1; i++)
                                sSQL = StringFunctions.Replace(sSQL, "$" + i, saParam[i - 1]);

                            // The script's result is not checked, so a script handler cannot stop
                            // the chain.
                            DataMethods2.glDBExecute(oClientInfo, sSQL);
                            break;
                        case SysEventActionTypes.wfSysEventActionTypeStoredProc:
                            // The procedure receives the whole parameter string as sIndex and
                            // returns bResult and sMsg as output parameters.
                            oStoredProc = StoredProc.goCreateSP(oClientInfo, frsEvent.get_Fields(1).sValue);
                            StoredProc.gbAppendParameterString(oStoredProc, "sIndex", sParams);
                            StoredProc.gbAppendParameterLong(oStoredProc, "bResult", 0, true);
                            StoredProc.gbAppendParameterString(oStoredProc, "sMsg", sMsg, true);
                            bIsValid = false;
                            // If execution fails, bIsValid stays false, so the run is treated like
                            // a procedure that returned a false bResult.
                            if (StoredProc.gbExecuteSP(oStoredProc))
                                bIsValid = DataTypeFunctions.gbCBool(StoredProc.gvntGetParameterValue(oStoredProc, "bResult"));

                            if (!bIsValid)
                            {
                                // On failure, the translated message replaces all earlier handler
                                // messages as sErrorMsg. The method then returns false at once,
                                // with no timing log and no later rows.
                                sMsg = Dictionary.gsTranslate(oClientInfo, Convert.ToString(StoredProc.gvntGetParameterValue(oStoredProc, "sMsg")
                                        ));
                                StoredProc.gbCloseSP(oStoredProc);
                                oStoredProc = null;
                                frsEvent.Close();
                                frsEvent = null;
                                sErrorMsg = sMsg;
                                bStop = true;
                                return false;
                            }
                            else
                                StoredProc.gbCloseSP(oStoredProc);

                            oStoredProc = null;
                            break;
                        case SysEventActionTypes.wfSysEventActionTypeDLL:
                            // ActionCommand names the component and BusinessTaskFullName the
                            // class. A trailing ".dll" in any letter case is removed first.
                            sObject = frsEvent.get_Fields(1).sValue;
                            if (StringFunctions.LCase(StringFunctions.Right(sObject, 4)) == ".dll")
                                sObject = StringFunctions.Left(sObject, StringFunctions.Len(sObject) - 4);

                            // When the text contains "11.", that part and everything after it are
                            // cut off before the object is created.
                            i = StringFunctions.InStr(-1, sObject, "11.");
                            if (i > 0) sObject = StringFunctions.Left(sObject, i - 1);

                            // The created object must implement ISysEvents or the cast throws. A
                            // new object is created for every row on every call.
                            oEvent = (ISysEvents)BasicFunctions.CreateObject(sObject, frsEvent.get_Fields(2).sValue);
                            // Only the three type codes are handled; any other value creates the
                            // object but calls nothing. OnInfo gets no stop flag, so ISysEvents
                            // objects cannot stop an info event.
                            switch (nEventType)
                            {
                                case SysEventTypes.wfSysEventTypeInfo:
                                    oEvent.OnInfo(oClientInfo, sPublisher, sEventName, sParams, ref sMsg);
                                    break;
                                case SysEventTypes.wfSysEventTypeBefore:
                                    oEvent.OnBefore(oClientInfo, sPublisher, sEventName, sParams, ref bStop,
                                        ref sMsg);
                                    break;
                                case SysEventTypes.wfSysEventTypeAfter:
                                    oEvent.OnAfter(oClientInfo, sPublisher, sEventName, sParams, ref bStop, ref sMsg);
                                    break;
                            }

                            break;
                        // Same name cleanup as above, but the object must implement ISysEvents2
                        // and also receives oParam.
                        case SysEventActionTypes.wfSysEventActionTypeDLL2:
                            sObject = frsEvent.get_Fields(1).sValue;
                            if (StringFunctions.LCase(StringFunctions.Right(sObject, 4)) == ".dll")
                                sObject = StringFunctions.Left(sObject, StringFunctions.Len(sObject) - 4);

                            i = StringFunctions.InStr(-1, sObject, "11.");
                            if (i > 0) sObject = StringFunctions.Left(sObject, i - 1);

                            oEvent2 = (ISysEvents2)BasicFunctions.CreateObject(sObject, frsEvent.get_Fields(2).sValue);
                            switch (nEventType)
                            {
                                case SysEventTypes.wfSysEventTypeInfo:
                                    oEvent2.OnInfo(oClientInfo, sPublisher, sEventName, sParams, oParam, ref sMsg);
                                    break;
                                case SysEventTypes.wfSysEventTypeBefore:
                                    oEvent2.OnBefore(oClientInfo, sPublisher, sEventName, sParams, oParam, ref bStop,
                                        ref sMsg);
                                    break;
                                case SysEventTypes.wfSysEventTypeAfter:
                                    oEvent2.OnAfter(oClientInfo, sPublisher, sEventName, sParams, oParam, ref bStop,
                                        ref sMsg);
                                    break;
                            }

                            break;
                    }

                    // The elapsed time covers only this handler, measured from dStartTime set
                    // before the switch. The log line names the command and class from fields 1
                    // and 2.
                    if (lSysEventLogTime != 0)
                    {
                        var lLogTime = (int)(DateTime.Now - dStartTime).TotalMilliseconds;
                        if (lLogTime > lSysEventLogTime)
                        {
                            var sLogMessage = $"SysEventLogTime - Publisher: {sPublisher} - EventName: {sEventName} - Command: {frsEvent[1].sValue} {frsEvent[2].sValue} - Milliseconds: {lLogTime}";
                            oClientInfo.LogSysEvent(sLogMessage);
                        }
                    }
                    
                    // Messages from successive handlers are joined without a separator. sMsg is
                    // reset so the next handler starts empty.
                    sErrorMsg += sMsg;
                    sMsg = "";
                    // A stop request ends the loop, so later rows in EventIndex order do not run
                    // and the method returns false.
                    if (bStop) break;
                }

                frsEvent.MoveNext();
            }

            frsEvent.Close();
            return !bStop;
        }
    }
}
