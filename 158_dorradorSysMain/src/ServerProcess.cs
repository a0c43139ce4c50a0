/*
 * Runs a batch job defined by a row of tsServerProcesses across three separate calls, with its
 * state kept in client values named "ServerProcess_<name>_...". gbStartServerProcess takes the
 * system locks, creates the process object, opens it and stores the parameters, the ";"-separated
 * item IDs and a batch counter. gbProcessItems is then called repeatedly; each call handles the
 * next window of IDs and sets bEnd once the last one is reached. gbCloseServerProcess lets the
 * object finish or cancel, releases the locks and clears the stored values. Each of the three
 * public methods obtains the process object and batch size through moInitProcess. The locks stay
 * held from a successful start until close.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using Extensions = dorrador.Sys.Data.Extensions;
using dorrador.Sys.Permissions;

namespace dorrador.Sys.Main
{
    public class ServerProcess
    {
        /// <summary>
        /// Locking defaults to an exclusive lock named after the process. The NoSysLock column or a
        /// SysLockType client value of -1 turns locking off, and 10 makes the lock shared. A value
        /// of 11 locks per division: for process "Export" in division 3, it takes an exclusive
        /// "ExportDiv3" lock plus a shared "Export" lock.
        /// </summary>
        public static bool gbStartServerProcess(ClientInfo oClientInfo, string sProcessName, string sParams, ref int lItemCount)
        {
            string sErr = "";
            IServerProcess oServerProcess;
            int lBatchSize = 0;
            string sItemIDs = "";
            bool bLocking = true;
            PublicEnums.wfEnumSysLockTypes nSysLockType = PublicEnums.wfEnumSysLockTypes.wfSysLockTypeExclusive;
            string sLockObject = sProcessName;
            string sSharedLockObject = "";
            if (DataMethods.gbGetDBValue(oClientInfo, "NoSysLock", "tsServerProcesses", "ProcessName=" + DataTools.gsStr2Sql(sProcessName), false, Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                bLocking = false;
            int lLockType = ClientValues.glGetClientValue(oClientInfo, "ServerProcess_" + sProcessName + "_SysLockType");
            if (lLockType == -1)
                bLocking = false;
            else if (lLockType == 10)
                nSysLockType = PublicEnums.wfEnumSysLockTypes.wfSysLockTypeShared;
            else if (lLockType == 11)
            {
                sSharedLockObject = sLockObject;
                sLockObject = sLockObject + "Div" + oClientInfo.oClientProperties.lDivisionNr;
            }
            if (bLocking)
            {
                // A lock that cannot be taken is reported through the client errors, and nothing
                // else is started.
                if (!SysLocks.gbSetSysLock(oClientInfo, nSysLockType, "ServerProcess", sLockObject, ref sErr))
                {
                    oClientInfo.oErrors.bAdd(0, sErr, "", Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }
                if (Extensions.bIsNotNullOrEmpty(sSharedLockObject))
                {
                    // If the shared lock fails, the division lock already taken is released, so
                    // nothing stays locked after a false return.
                    if (!SysLocks.gbSetSysLock(oClientInfo, PublicEnums.wfEnumSysLockTypes.wfSysLockTypeShared, "ServerProcess", sSharedLockObject, ref sErr))
                    {
                        SysLocks.gReleaseSysLock(oClientInfo, "ServerProcess", sLockObject);
                        oClientInfo.oErrors.bAdd(0, sErr, "", Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }
                }
            }
            // From here on, every failure path releases both locks before returning false.
            oServerProcess = moInitProcess(oClientInfo, sProcessName, ref lBatchSize);
            if (oServerProcess == null)
            {
                if (bLocking)
                    SysLocks.gReleaseSysLock(oClientInfo, "ServerProcess", sLockObject);
                if (bLocking && Extensions.bIsNotNullOrEmpty(sSharedLockObject))
                    SysLocks.gReleaseSysLock(oClientInfo, "ServerProcess", sSharedLockObject);
                return false;
            }
            if (!oServerProcess.bOpenServerProcess(oClientInfo, sParams))
            {
                // The generic message is added only when the process object left no error text of
                // its own.
                if (Extensions.bIsNullOrEmpty(oClientInfo.oErrors.sErrText()))
                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Der Prozess konnte nicht gestartet werden."), "", Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                if (bLocking)
                    SysLocks.gReleaseSysLock(oClientInfo, "ServerProcess", sLockObject);
                if (bLocking && Extensions.bIsNotNullOrEmpty(sSharedLockObject))
                    SysLocks.gReleaseSysLock(oClientInfo, "ServerProcess", sSharedLockObject);
                return false;
            }
            if (!oServerProcess.bGetItemList(oClientInfo, sParams, ref sItemIDs))
            {
                if (Extensions.bIsNullOrEmpty(oClientInfo.oErrors.sErrText()))
                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln der zu bearbeitenden Datensätze."), "", Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                if (bLocking)
                    SysLocks.gReleaseSysLock(oClientInfo, "ServerProcess", sLockObject);
                if (bLocking && Extensions.bIsNotNullOrEmpty(sSharedLockObject))
                    SysLocks.gReleaseSysLock(oClientInfo, "ServerProcess", sSharedLockObject);
                return false;
            }
            // The stored parameters and IDs are what gbProcessItems and gbCloseServerProcess read
            // later. The batch counter restarts at 0.
            ClientValues.gbSetClientValue(oClientInfo, "ServerProcess_" + sProcessName + "_Params", sParams);
            ClientValues.gbSetClientValue(oClientInfo, "ServerProcess_" + sProcessName + "_IDs", sItemIDs);
            ClientValues.gbSetClientValue(oClientInfo, "ServerProcess_" + sProcessName + "_Batch", 0);
            // An empty ID list holds no item (splitting an empty string yields one empty element).
            lItemCount = Extensions.bIsNullOrEmpty(sItemIDs) ? 0 : StringFunctions.Split(sItemIDs, ";").GetUpperBound(0) + 1;
            // On success the locks remain held until gbCloseServerProcess is called.
            return true;
        }
#pragma warning disable CS0168 // Die Variable ist deklariert, wird aber nie verwendet.
        /// <summary>
        /// Handles the next batch of the list stored at start. bEnd is only ever set to true here,
        /// never reset, so the caller must initialise it. lProcessedItem reports the 1-based
        /// position of the last item attempted.
        /// </summary>
        public static bool gbProcessItems(ClientInfo oClientInfo, string sProcessName, ref bool bEnd, ref int lProcessedItem)
        {
            IServerProcess oServerProcess;
            DynamicObject oData = new DynamicObject();
            int lBatchSize = 0;
            oServerProcess = moInitProcess(oClientInfo, sProcessName, ref lBatchSize);
            if (oServerProcess == null)
                return false;
            string sParams = ClientValues.gsGetClientValue(oClientInfo, "ServerProcess_" + sProcessName + "_Params");
            string sItemIDs = ClientValues.gsGetClientValue(oClientInfo, "ServerProcess_" + sProcessName + "_IDs");
            int lBatch = ClientValues.glGetClientValue(oClientInfo, "ServerProcess_" + sProcessName + "_Batch");

            // The counter is advanced before the batch runs. A batch that fails or is cut short is
            // therefore not repeated by the next call.
            ClientValues.gbSetClientValue(oClientInfo, "ServerProcess_" + sProcessName + "_Batch", lBatch + 1);


            // The window is zero-based and inclusive. With batch size 50, batch 2 covers items 100
            // to 149.
            int lBatchStart = lBatch * lBatchSize;
            int lBatchEnd = (lBatch + 1) * lBatchSize - 1;


            // bOpenBatch is called before any item. If it fails, the method returns without
            // calling bCloseBatch.
            if (!oServerProcess.bOpenBatch(oClientInfo, sParams, oData))
            {
                if (Extensions.bIsNullOrEmpty(oClientInfo.oErrors.sErrText()))
                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Öffnen eines Prozesses-Bereichs."), "", Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }
            bool bSucceeded = true;
            // An empty ID list gives an empty array, with an upper bound of -1.
            string[] sItemIDList = Extensions.bIsNullOrEmpty(sItemIDs) ? new string[0] : StringFunctions.Split(sItemIDs, ";");
            // The window is clipped to the list, and that batch is marked as the last. For
            // example, with 120 IDs, batch 2's end of 149 becomes 119. An empty list ends on the
            // first call with no items processed.
            if (lBatchEnd > sItemIDList.GetUpperBound(0))
            {
                lBatchEnd = sItemIDList.GetUpperBound(0);
                bEnd = true;
            }
            int lSubBatchItem;
            for (lSubBatchItem = lBatchStart; lSubBatchItem <= lBatchEnd; ++lSubBatchItem)
            {
                lProcessedItem = lSubBatchItem + 1;
                // Processing stops at the first item that fails. The remaining items of this
                // window are skipped.
                bSucceeded = oServerProcess.bProcessItem(oClientInfo, sParams, oData, sItemIDList[lSubBatchItem]);
                if (!bSucceeded)
                {
                    break;
                }
            }
            if (!bSucceeded)
            {
                if (Extensions.bIsNullOrEmpty(oClientInfo.oErrors.sErrText()))
                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Verarbeiten eines Prozesses-Bereichs."), "", Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
            }
            // The LastBatch flag exists in client values only while bCloseBatch runs. It is
            // cleared again whichever way the close turns out.
            ClientValues.gbSetClientValue(oClientInfo, "ServerProcess_" + sProcessName + "_LastBatch", DataTypeFunctions.glCInt(bEnd));
            // bCloseBatch runs even after an item failed, so the per-batch data in oData is always
            // closed once it has been opened.
            if (!oServerProcess.bCloseBatch(oClientInfo, sParams, oData))
            {
                ClientValues.gbClearClientValue(oClientInfo, "ServerProcess_" + sProcessName + "_LastBatch");
                if (Extensions.bIsNullOrEmpty(oClientInfo.oErrors.sErrText()))
                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Schließen eines Prozesses-Bereichs."), "", Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }
            ClientValues.gbClearClientValue(oClientInfo, "ServerProcess_" + sProcessName + "_LastBatch");
            // When closing succeeds, the result reflects the items: false if any item failed.
            return bSucceeded;
        }
        /// <summary>
        /// Rebuilds the same lock names as the start did, from the same NoSysLock column and
        /// SysLockType client value. Type 10 needs no branch, because release takes only the name.
        /// </summary>
        public static bool gbCloseServerProcess(ClientInfo oClientInfo, string sProcessName, bool bCancel)
        {
            IServerProcess oServerProcess;
            int lBatchSize = 0;
            string sParams;
            bool bLocking = true;
            string sLockObject = sProcessName;
            string sSharedLockObject = "";
            if (DataMethods.gbGetDBValue(oClientInfo, "NoSysLock", "tsServerProcesses", "ProcessName=" + DataTools.gsStr2Sql(sProcessName), false, Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                bLocking = false;
            int lLockType = ClientValues.glGetClientValue(oClientInfo, "ServerProcess_" + sProcessName + "_SysLockType");
            if (lLockType == -1)
                bLocking = false;
            else if (lLockType == 11)
            {
                sSharedLockObject = sLockObject;
                sLockObject = sLockObject + "Div" + oClientInfo.oClientProperties.lDivisionNr;
            }
            // Even when the process object cannot be created, the locks are still released.
            oServerProcess = moInitProcess(oClientInfo, sProcessName, ref lBatchSize);
            if (oServerProcess == null)
            {
                if (bLocking)
                    SysLocks.gReleaseSysLock(oClientInfo, "ServerProcess", sLockObject);
                if (bLocking && Extensions.bIsNotNullOrEmpty(sSharedLockObject))
                    SysLocks.gReleaseSysLock(oClientInfo, "ServerProcess", sSharedLockObject);
                return false;
            }

            sParams = ClientValues.gsGetClientValue(oClientInfo, "ServerProcess_" + sProcessName + "_Params");
            // bCancel is passed through to the process object. On failure the locks are released,
            // but the stored parameters, IDs and counter are left in place.
            if (!oServerProcess.bCloseServerProcess(oClientInfo, sParams, bCancel))
            {
                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Der Prozess konnte nicht ordnungsgemäß beendet werden."), "", Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                if (bLocking)
                    SysLocks.gReleaseSysLock(oClientInfo, "ServerProcess", sLockObject);
                if (bLocking && Extensions.bIsNotNullOrEmpty(sSharedLockObject))
                    SysLocks.gReleaseSysLock(oClientInfo, "ServerProcess", sSharedLockObject);
                return false;
            }
            if (bLocking)
                SysLocks.gReleaseSysLock(oClientInfo, "ServerProcess", sLockObject);
            if (bLocking && Extensions.bIsNotNullOrEmpty(sSharedLockObject))
                SysLocks.gReleaseSysLock(oClientInfo, "ServerProcess", sSharedLockObject);
            // Clearing the stored values on success ends the run; a new run must start again with
            // gbStartServerProcess.
            ClientValues.gbClearClientValue(oClientInfo, "ServerProcess_" + sProcessName + "_Params");
            ClientValues.gbClearClientValue(oClientInfo, "ServerProcess_" + sProcessName + "_IDs");
            ClientValues.gbClearClientValue(oClientInfo, "ServerProcess_" + sProcessName + "_Batch");
            return true;
        }
#pragma warning restore CS0168 // Die Variable ist deklariert, wird aber nie verwendet.
        /// <summary>
        /// Reads the process definition by name and creates its object from the BusinessComponent
        /// and BusinessTask columns. It returns null with an error added when the row is missing or
        /// creation throws.
        /// </summary>
        private static IServerProcess moInitProcess(ClientInfo oClientInfo, string sProcessName, ref int lBatchSize)
        {
            IServerProcess oProcess;
            Recordset rsProcess = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsServerProcesses", "ProcessName=" + DataTools.gsStr2Sql(sProcessName), "", "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (rsProcess.EOF)
            {
                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Initialisieren des Prozesses"), "", Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return null;
            }
            try
            {
                oProcess = (IServerProcess)BasicFunctions.CreateObject(rsProcess["BusinessComponent"].sValue, rsProcess["BusinessTask"].sValue);
            }
            catch (Exception eException)
            {
                // The exception is written to the system log; the user gets only the translated
                // generic message.
                oClientInfo.LogSysEvent(eException, "Servermethod: ");
                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Initialisieren des Prozessobjekts"), "", Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return null;
            }
            // A non-zero BatchSize client value overrides the table's BatchSize column.
            lBatchSize = ClientValues.glGetClientValue(oClientInfo, "ServerProcess_" + sProcessName + "_BatchSize");
            if (lBatchSize == 0)
                lBatchSize = rsProcess["BatchSize"].lValue;
            return oProcess;
        }

    }
}
