/*
 * Undoes the processing of a cost booking session, driven by the IServerProcess calls.
 * bOpenServerProcess clears three client values, and bGetItemList turns the session id in sParams
 * into a semicolon list of that session's processed position ids. bProcessItem then undoes each
 * position and increments the OK or the error counter kept in client values. bCloseServerProcess
 * builds a translated summary from both counters and stores it as the info value. The counters are
 * shared across calls, and the clearing at the start keeps one run from adding to the values of an
 * earlier run.
 */
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Accounting.Cost
{
    public class UndoProcessSession : IServerProcess
    {
        #region IServerProcess Members

        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            ClientValues.gbClearClientValue(oClientInfo, "AccountingCostUndoProcessSessionInfo");
            ClientValues.gbClearClientValue(oClientInfo, "AccountingCostUndoProcessSessionOK");
            ClientValues.gbClearClientValue(oClientInfo, "AccountingCostUndoProcessSessionErr");
            return true;
        }

        /// <summary>
        /// Both batch hooks do nothing and return true.
        /// </summary>
        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            int iOK = ClientValues.glGetClientValue(oClientInfo, "AccountingCostUndoProcessSessionOK");
            int iErr = ClientValues.glGetClientValue(oClientInfo, "AccountingCostUndoProcessSessionErr");
            // $1 and $2 are placeholders that are replaced after translation. "\\n" in the literal
            // is a backslash followed by n, not a line break.
            string sResult = Dictionary.gsTranslate(oClientInfo, "Die Buchungssitzung wurde zurückgesetzt.\\n$1 Positionen ausgebucht\\n$2 Positionen konten nicht zurückgesetzt werden");
            sResult = StringFunctions.Replace(sResult, "$1", iOK, true);
            sResult = StringFunctions.Replace(sResult, "$2", iErr, true);

            ClientValues.gbSetClientValue(oClientInfo, "AccountingCostUndoProcessSessionInfo", sResult);
            return true;
        }

        /// <summary>
        /// Identifiziert die IDs der zu bearbeitenden Datensätze und gibt diese in einem durch Semikolons
        /// getrennten String zurück.
        /// </summary>
        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {
            int SessionID = sParams.glCInt();
            // A session id of 0 is rejected with an error and no item list.
            if (SessionID == 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler bei Übermittlung der Sitzungs-ID"));
                return false;
            }

            // Only positions in state Processed are listed, so new positions and positions already
            // undone are skipped.
            FastRecordset oRS = DataMethods.gfrsGetFastRecordset(oClientInfo, "PosID", "tdCostBookingSessionPos",
                "PosState=" + (int)wfPosState.Processed + " AND SessionID=" + SessionID, "", "BookingDate,PosID");

            FastString fsItemList = new FastString();
            bool bFirstRecord = true;
            // A separator goes before every id except the first, so ids 12 and 15 give "12;15". No
            // rows give an empty list, and the method still returns true.
            while (!oRS.EOF)
            {
                if (bFirstRecord)
                    bFirstRecord = false;
                else
                    fsItemList.bAppend(";");

                fsItemList.bAppend(oRS[0].lValue);
                oRS.MoveNext();
            }

            sItemList = fsItemList.sString;

            return true;
        }

        /// <summary>
        /// Führt die eigentliche Arbeit für einen Datensatz aus. Am Besten istgleich die ganze Transaktion
        /// für einen Datensatz drin.
        /// </summary>
        /// <returns>
        /// false, wenn keine gültige Positions-ID übergeben wurde, sonst true
        /// </returns>
        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
        {
            bool bRez = true;
            int lPosID = sItemID.glCInt();
            // An id of 0 returns false without touching either counter.
            if (lPosID == 0)
                return false;

            CostBookingSessionPos oPos = new CostBookingSessionPos();
            // A failed load skips the undo but still counts as an error.
            if (!oPos.bLoad(oClientInfo, lPosID, true))
                bRez = false;

            if (bRez)
                bRez = oPos.bUndoProcess(oClientInfo);

            if (bRez)
            {
                int lOK = ClientValues.glGetClientValue(oClientInfo, "AccountingCostUndoProcessSessionOK");
                lOK++;
                ClientValues.gbSetClientValue(oClientInfo, "AccountingCostUndoProcessSessionOK", lOK);
            }
            else
            {
                int lErr = ClientValues.glGetClientValue(oClientInfo, "AccountingCostUndoProcessSessionErr");
                lErr++;
                ClientValues.gbSetClientValue(oClientInfo, "AccountingCostUndoProcessSessionErr", lErr);
            }

            // This returns true whether or not the undo succeeded; failures show only in the error
            // counter.
            return true;
        }
        #endregion IServerProcess Members
    }
}
