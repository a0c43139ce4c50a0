/*
 * Reverses the transfer of one cash book period. For each transferred position it undoes and
 * deletes the booking position, clears the position's BookingPosID, and counts the result in
 * client values that the summary reads at the end. bOpenServerProcess checks the period and zeroes
 * the counters, bGetItemList lists the positions, bProcessItem reverses one, and
 * bCloseServerProcess builds the text. No session ID is shared, because each booking is found
 * through the position's BookingPosID.
 */
using System;

using dorrador.Sys;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Accounting.Tools
{
    /// <summary>
    /// Takes the same "CashBookID;Period" parameters as CashBookTransfer.
    /// </summary>
    public class CashBookTransferUndo : IServerProcess
    {
        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            string[] aParams = StringFunctions.Split(sParams, ";");

            if (BasicFunctions.UBound(aParams) < 1)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler bei der Parameterübergabe."));
                return false;
            }

            int lPeriod = DataTypeFunctions.glCInt(aParams[1]);

            // Wenn die Periode gesperrt ist, kann die Übergabe nicht durchgeführt werden
            if (Period.gbPeriodLocked(oClientInfo, lPeriod))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Die Buchungsperiode ist gesperrt."));
                return false;
            }
            else
            {
                if (Period.gbPeriodClosed(oClientInfo, lPeriod))
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Die Buchungsperiode ist bereits abgeschlossen."));
                    return false;
                }
            }

            // In continuous numbering mode the undo goes backwards through the year. Transferred
            // positions in any later period of the same year block it, with an upper bound of the
            // year followed by "999". For period 1234005 this checks 1234006 to 1234999, mirroring
            // the transfer, which blocks on untransferred earlier periods.
            if (GeneralProperties.glGetGeneralProperty(oClientInfo, "CashBookBookingNumbering") == 1)
            {
                // Vorhandene Buchungsnummern der späteren Perioden überprüfen
                string sYear = DataTypeFunctions.glCInt(StringFunctions.Left(aParams[1], 4)).ToString();
                var sSql1 = "CashBookID=" + DataTypeFunctions.glCInt(aParams[0]) + " AND BookingPeriod>" + DataTypeFunctions.glCInt(aParams[1])
                           + " AND BookingPosID<>0 AND BookingPosID IS NOT NULL AND BookingPeriod<=" + sYear + "999";
                if (DataMethods.gbDBExists(oClientInfo, "PosID", "tdCashBookPos", sSql1))
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Es existieren bereits verbuchte Positionen späterer Perioden. Bitte setzen Sie diese zuerst zurück."));
                    return false;
                }
            }

            // Return value auf nicht übernommen setzen
            ClientValues.gbSetClientValue(oClientInfo, "CashBookTransferUndo_BookingOK", 0);
            // These counters use their own client value names, separate from those of the
            // transfer.
            ClientValues.gbSetClientValue(oClientInfo, "CashBookTransferUndo_BookingErr", 0);

            return true;
        }

        /// <summary>
        /// Lists the period's positions that have a booking and a cash book template, for example
        /// "17;18;25". A NULL BookingPosID fails the &lt;&gt; comparison in SQL, and positions with
        /// TemplateID 0 are not listed. With no match the list is empty and the method returns
        /// true.
        /// </summary>
        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {
            string[] aParams;
            FastRecordset oFrs;
            bool bString = false;
            string sSql, sFields;
            FastString oFs = new FastString();

            aParams = StringFunctions.Split(sParams, ";");

            if (BasicFunctions.UBound(aParams) < 1)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler bei der Parameterübergabe"));
                return false;
            }

            // SQL für die Suche der Daten
            sSql = "CashBookID=" + DataTypeFunctions.glCInt(aParams[0]) + " AND BookingPeriod=" + DataTypeFunctions.glCInt(aParams[1]) + " AND BookingPosID<>0  AND TemplateID<>0";
            sFields = "BookingDate,PosNumber,PosID";
            oFrs = DataMethods.gfrsGetFastRecordset(oClientInfo, "PosID", "tdCashBookPos", sSql, "", sFields);
            while (!oFrs.EOF)
            {
                if (bString) oFs.bAppend(";"); else bString = true;
                oFs.bAppend(oFrs[0].lValue);
                oFrs.MoveNext();
            }
            sItemList = oFs.sString;

            return true;
        }

        /// <summary>
        /// Nothing is passed on, since bProcessItem finds each booking through the position itself.
        /// </summary>
        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        /// <summary>
        /// Always returns true, and the outcome shows only in the counters, with no error text
        /// written to the position. Positions without a booking, or with a booking from another
        /// source, return early and are not counted.
        /// </summary>
        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
        {
            Main.SessionPos oSessionPos;
            int lSessionPosID;

            int lCashBookPosID = DataTypeFunctions.glCInt(sItemID);
            int lUpdateCnt;

            bool bReturn = false;

            // Keine Buchung vorhanden
            lSessionPosID = DataMethods.glGetDBValue(oClientInfo, "BookingPosID", "tdCashBookPos", "PosID=" + lCashBookPosID);
            if (lSessionPosID == 0) return true;

            // Die manuell erfassten Buchungen des Kassenbuches werden nicht zurückgesetzt
            int lSessionPosSource = DataMethods.glGetDBValue(oClientInfo, "SessionPosSource", "tdBookingSessionPos", "PosID=" + lSessionPosID);
            // Only bookings carrying the cash transfer source marker set by CashBookTransfer are
            // reversed.
            if (lSessionPosSource != (int)Main.wfEnumAccWorkLogFileTypes.wfAWOutputJournalCASH) return true;

            // Verbuchte Kassenbuch-Positionen vollständig löschen (Tempbuchung, Buchungen, usw.)
            oSessionPos = new Main.SessionPos();
            // If bLoad fails, bReturn is set to true, so a booking that cannot be loaded is
            // treated as gone and the link is still cleared.
            if (oSessionPos.bLoad(oClientInfo, lSessionPosID, true))
            {
                // Deletion runs only after bUndoProcess succeeds. If either step fails, the link
                // stays and an error is counted.
                if (oSessionPos.bUndoProcess(oClientInfo, (int)Main.wfEnumAccWorkLogFileTypes.wfAWOutputJournalCASH))
                    bReturn = Main.SessionPos.bDelete(oClientInfo, lSessionPosID);
            }
            else
                bReturn = true;

            if (bReturn)
            {
                // Den Buchungsverweis auf der KB-Position löschen
                DataMethods2.glDBUpdate(oClientInfo, "tdCashBookPos", "BookingPosID=NULL", "PosID=" + lCashBookPosID);

                // Only the link has been cleared, and PosNumber keeps the value the transfer
                // wrote. The position now counts as reset.
                lUpdateCnt = ClientValues.glGetClientValue(oClientInfo, "CashBookTransferUndo_BookingOK");
                ClientValues.gbSetClientValue(oClientInfo, "CashBookTransferUndo_BookingOK", lUpdateCnt + 1);
            }
            else
            {
                lUpdateCnt = ClientValues.glGetClientValue(oClientInfo, "CashBookTransferUndo_BookingErr");
                ClientValues.gbSetClientValue(oClientInfo, "CashBookTransferUndo_BookingErr", lUpdateCnt + 1);
            }

            return true;
        }

        /// <summary>
        /// Builds the summary as the transfer does, storing it under CashBookTransferUndoInfo
        /// whether or not bCancel is set.
        /// </summary>
        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            int lBookingOK = ClientValues.glGetClientValue(oClientInfo, "CashBookTransferUndo_BookingOK");
            int lBookingErr = ClientValues.glGetClientValue(oClientInfo, "CashBookTransferUndo_BookingErr");

            // Bildschrimmmeldung vorbereiten
            string sTxt =
                Dictionary.gsTranslate(oClientInfo, "Die Kassenbuchungen wurde zurückgesetzt") + StringFunctions.vbCrLf() +
                Dictionary.gsTranslate(oClientInfo, "$1 Buchungen zurückgesetzt") + StringFunctions.vbCrLf() +
                Dictionary.gsTranslate(oClientInfo, "$2 Buchungen konnten nicht zurückgesetzt werden");

            sTxt = StringFunctions.Replace(sTxt, "$1", lBookingOK);
            sTxt = StringFunctions.Replace(sTxt, "$2", lBookingErr);
            ClientValues.gbSetClientValue(oClientInfo, "CashBookTransferUndoInfo", sTxt);

            return true;
        }

        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }
    }
}
