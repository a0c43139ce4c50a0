/*
 * Executes a payment-proposal batch inside one database transaction. The shorter overloads of
 * gbProcessProposalBatch each supply one default and forward to the full version. That version
 * validates the parameters and the batch state, opens the transaction and deletes the positions
 * that may not be paid. It then optionally stores a due date and raises a before-event whose
 * handlers can cancel the run. With a booking mode it books each remaining position and flags it,
 * rolling back at the first failure; without one it only flags the positions. Finally it marks the
 * batch with BatchState -1 and the booking date and commits.
 */
using dorrador.BusinessTasks.OpenItems.Accounting;
using dorrador.BusinessTasks.OpenItems.TransferAccounting.FMS;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using System;
using System.Text;

using wf1 = dorrador.Sys.Data;
using wf2 = dorrador.Sys.Main;
using wf3 = dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Accounting.PaymentProposal
{
    public class PaymentProposalProcess
    {
        /// <summary>
        /// Verbucht eine Zahlung auf Stapelebene
        /// </summary>
        /// <param name="oClientInfo">Klasse mit den wichtigsten Client-Informationen</param>
        /// <param name="lBatchID">Kennung der Zahlstapels</param>
        /// <param name="lBankAccountID">Kennung der Bankverbindung über die verbucht werden soll.</param>
        public static bool gbProcessProposalBatch(ClientInfo oClientInfo, int lBatchID, int lBankAccountID, int lOutputType, int lBookingMode, DateTime dtBookingDate)
        {
            // This overload uses DataTypeFunctions.dtNull as the due date; the overloads it
            // forwards through then supply 0 for lCombineItems and false for bKonfipay.
            return gbProcessProposalBatch(oClientInfo, lBatchID, lBankAccountID, lOutputType, lBookingMode, dtBookingDate, DataTypeFunctions.dtNull);
        }

        /// <summary>
        /// This overload behaves like the first one but keeps the caller's lCombineItems.
        /// </summary>
        public static bool gbProcessProposalBatch(ClientInfo oClientInfo, int lBatchID, int lBankAccountID, int lOutputType, int lBookingMode, DateTime dtBookingDate, int lCombineItems)
        {
            return gbProcessProposalBatch(oClientInfo, lBatchID, lBankAccountID, lOutputType, lBookingMode, dtBookingDate, DataTypeFunctions.dtNull, lCombineItems);
        }

        /// <summary>
        /// This overload keeps the caller's due date and supplies 0 for lCombineItems.
        /// </summary>
        public static bool gbProcessProposalBatch(ClientInfo oClientInfo, int lBatchID, int lBankAccountID, int lOutputType, int lBookingMode, DateTime dtBookingDate, DateTime dtDueDate)
        {
            return gbProcessProposalBatch(oClientInfo, lBatchID, lBankAccountID, lOutputType, lBookingMode, dtBookingDate, dtDueDate, 0);
        }

        /// <summary>
        /// This overload supplies false for bKonfipay.
        /// </summary>
        public static bool gbProcessProposalBatch(ClientInfo oClientInfo, int lBatchID, int lBankAccountID, int lOutputType, int lBookingMode, DateTime dtBookingDate, DateTime dtDueDate, int lCombineItems)
        {
            return gbProcessProposalBatch(oClientInfo, lBatchID, lBankAccountID, lOutputType, lBookingMode, dtBookingDate, dtDueDate, lCombineItems, false);
        }

        /// <summary>
        /// lCombineItems and bKonfipay are not used anywhere else in this method; they only reach
        /// event handlers through dProc.
        /// </summary>
        public static bool gbProcessProposalBatch(ClientInfo oClientInfo, int lBatchID, int lBankAccountID, int lOutputType, int lBookingMode, DateTime dtBookingDate, DateTime dtDueDate, int lCombineItems, bool bKonfipay)
        {
            string sSql;

            // This is checked once per call and chooses, for every position, between
            // OpenItemBooking.gbBookPaymentCred and OICredAccounting.gbAddPaymentEx.
            bool bFMS = Editions.gbCheckDBEditions(oClientInfo, "FMS");

            //Prüfen ob die Batch ID gepasst hat.
            if (lBatchID == 0)
            {
                // All parameter and state checks run before the transaction is opened, so these
                // early returns need no rollback.
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler bei der Übergabe der Stapel-Kennung."));
                return false;
            }

            // Bankeinstellug prüfen
            if (lBankAccountID == 0)
            {
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie eine Hausbank an."));
                return false;
            }

            // Ausgabeformat prüfen
            if (lOutputType == 0)
            {
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler bei der Übergabe des Ausgabeformats."));
                return false;
            }

            //Wurde ein Buchungsmodus angegeben prüfe ob das Buchungsdatum auch gültig ist.
            if ((lBookingMode != 0) && !wf3.DataTypeFunctions.gbDate(dtBookingDate))
            {
                // The booking date is validated only when a booking mode is set. With mode 0,
                // whatever dtBookingDate was passed is still written to the batch at the end.
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie ein gültiges Buchungsdatum an."));
                return false;
            }

            // Sicherstellen das der Stapel nicht schon verbucht wurde.
            if (wf1.DataMethods.gbDBExists(oClientInfo, "1", "tdPaymentBatches", "BatchState=-1 AND BatchID=" + lBatchID))
            {
                // BatchState -1 is what this method writes on success, so a batch that went
                // through once is refused on every later call.
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Der Stapel wurde bereits ausgeführt."));
                return false;
            }

            //Transaktion beginnen
            if (!oClientInfo.oDataConn.gbBeginTrans(oClientInfo))
            {
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Öffnen der Transaktion."));
                return false;
            }

            // Removes the positions that must not be paid: ProcessFlag 0 or NULL, an open item
            // with PaymentBlocked -1, a supplier with IsPaymentBlocked -1, or an open item that no
            // longer exists (the LEFT JOIN leaves oi.OpenItemID NULL). This runs after the
            // transaction is opened and before the event, so handlers and the booking loop see
            // only the remaining positions.
            StringBuilder sbSql = new StringBuilder("DELETE FROM tdPaymentBatchPos FROM tdPaymentBatchPos pbp LEFT JOIN");
            sbSql.Append(" tdOpenItemsCredMain oi ON pbp.OpenItemID=oi.OpenItemID");
            sbSql.Append(" LEFT JOIN tdSuppliers s ON oi.SupplierID=s.SupplierID");
            sbSql.Append(" WHERE (ProcessFlag=0 OR ProcessFlag IS NULL OR oi.PaymentBlocked=-1 OR oi.OpenItemID IS NULL OR s.IsPaymentBlocked=-1) AND pbp.BatchID=");
            sbSql.Append(lBatchID);

            DataMethods2.glDBExecute(oClientInfo, sbSql.ToString());

            // The due date is written only when gbDate accepts it.
            if (wf3.DataTypeFunctions.gbDate(dtDueDate))
                DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatches", "DueDate=" + dtDueDate.gs2Sql(), "BatchID=" + lBatchID);

            // Carries every parameter of the call to the handlers of the PaymentProposal /
            // ProcessProposalBatch before-event.
            var dProc = new wf3.DynamicObject();
            dProc.set_Prop("BatchID", lBatchID);
            dProc.set_Prop("BankAccountID", lBankAccountID);
            dProc.set_Prop("OutputType", lOutputType);
            dProc.set_Prop("BookingMode", lBookingMode);
            dProc.set_Prop("BookingDate", dtBookingDate);
            dProc.set_Prop("CombineOpenItems", lCombineItems);
            dProc.set_Prop("Konfipay", bKonfipay);

            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "PaymentProposal", "ProcessProposalBatch", "", dProc);

            // A handler that sets the Error property cancels the run. The transaction is rolled
            // back and false is returned, and this method adds no error text of its own.
            if (dProc.get_bProp("Error", false))
            {
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                return false;
            }

            //Vorbereitungen für die eigentliche Zahlung
            if (lBookingMode != 0)
            {
                // lAccountID becomes the counter account for every payment booked below.
                wf1.Recordset oRetValues;
                bool bFlag;
                int lAccountID;

                //Temporäres Konto festlegen
                if (lBookingMode == 2)
                {
                    // Booking mode 2 books against the bank's ImpersonalAccountID; any other
                    // nonzero mode, such as 1, uses its CashTransferAccountID. Because of the
                    // inner join, an ID is found only when the matching tdImpersonalAccounts row
                    // exists. A result of 0 is treated as not found, so the method rolls back and
                    // aborts.
                    lAccountID = wf1.DataMethods.glGetDBValue(oClientInfo
                                                  , "ImpersonalAccountID"
                                                  , "tdBankAccounts ba INNER JOIN tdImpersonalAccounts ia ON ia.AccountID=ba.ImpersonalAccountID"
                                                  , "BankAccountID=" + lBankAccountID);
                    if (lAccountID == 0)
                    {
                        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                        oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Das Sachkonto für die Hausbank konnte nicht ermittelt werden."));
                        return false;
                    }
                }
                else
                {
                    lAccountID = wf1.DataMethods.glGetDBValue(oClientInfo
                                                  , "CashTransferAccountID"
                                                  , "tdBankAccounts ba INNER JOIN tdImpersonalAccounts ia ON ia.AccountID=ba.CashTransferAccountID"
                                                  , "BankAccountID=" + lBankAccountID);
                    if (lAccountID == 0)
                    {
                        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                        oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Das Sachkonto Geldtransit für die Hausbank konnte nicht ermittelt werden."));
                        return false;
                    }
                }

                //Jetzt zahlen.
                string sBatchNumber;
                int lDivisionNumber;

                //Divison holen
                lDivisionNumber = wf1.DataMethods.glGetDBValue(oClientInfo, "DivisionNumber", "tdPaymentBatches", "BatchID=" + lBatchID);
                // The division and batch number are read once per batch, and sBatchNumber serves
                // as the booking number for the positions.
                sBatchNumber = wf1.DataMethods.gsGetDBValue(oClientInfo, "BatchNumber", "tdPaymentBatches", "BatchID=" + lBatchID);

                // Loads every position left after the delete above; they are booked one after
                // another until the first failure.
                oRetValues = wf1.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPaymentBatchPos", "BatchID=" + lBatchID);
                // lBookingNumberType is queried again for each position. When it returns 1, the
                // position's own OpenItemNr replaces sBatchNumber, so each position gets its own
                // number.
                while (!oRetValues.EOF)
                {
                    //Pos-Buchungsnummer ermitteln
                    if (PaymentBaseData.lBookingNumberType(oClientInfo) == 1)
                        sBatchNumber = wf1.DataMethods.gsGetDBValue(oClientInfo, "OpenItemNr", "tdOpenItemsCredMain", "OpenItemID=" + oRetValues["OpenItemID"].lValue);

                    // Both routines receive the same open item, date, currency, amounts,
                    // SetCompleted flag, account and booking number. The FMS routine additionally
                    // gets the division, the position's CompletedAccountID, the booking date a
                    // second time and the position's BookingText.
                    if (bFMS)
                        bFlag = OpenItemBooking.gbBookPaymentCred(oClientInfo,
                                                                          oRetValues["OpenItemID"].lValue,
                                                                          dtBookingDate,
                                                                          oRetValues["CurrUnit"].sValue,
                                                                          oRetValues["PaymentAmount"].cValue,
                                                                          oRetValues["CashDiscountAmount"].cValue,
                                                                          oRetValues["SetCompleted"].bValue,
                                                                          lAccountID,
                                                                          sBatchNumber,
                                                                          lDivisionNumber,
                                                                          oRetValues["CompletedAccountID"].lValue,
                                                                          dtBookingDate,
                                                                          oRetValues["BookingText"].sValue);
                    else
                        bFlag = OICredAccounting.gbAddPaymentEx(oClientInfo,
                                                                      oRetValues["OpenItemID"].lValue,
                                                                      dtBookingDate,
                                                                      oRetValues["CurrUnit"].sValue,
                                                                      oRetValues["PaymentAmount"].cValue,
                                                                      oRetValues["CashDiscountAmount"].cValue,
                                                                      oRetValues["SetCompleted"].bValue,
                                                                      lAccountID,
                                                                      sBatchNumber);

                    // A booked position gets ProcessFlag 2 and a cleared ErrorText.
                    if (bFlag)
                    {
                        sSql = "ErrorText=NULL,ProcessFlag=2";
                        DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatchPos", sSql, "PosID=" + oRetValues["PosID"].lValue);
                    }
                    else
                    {
                        // On failure the transaction is rolled back first. The error text comes
                        // from oErrors, or from a translated default when that is empty, and it is
                        // stored on the failing position with ProcessFlag 3. The method then
                        // returns false, so later positions are not booked and the batch state is
                        // not changed.
                        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);

                        string sErrText = oClientInfo.oErrors.sErrText();

                        if (sErrText.bIsNullOrEmpty())
                            sErrText = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Verbuchen des Offenen Posten");

                        sSql = "ErrorText=" + DataTools.gsStr2Sql(sErrText) + " ,ProcessFlag=3";
                        DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatchPos", sSql, "PosID=" + oRetValues["PosID"].lValue);
                        return false;
                    }

                    oRetValues.MoveNext();
                }
            }
            else
            {
                //Nur den Status der positionen auf "in Ordnung" setzen.
                wf1.Recordset oRetValues = wf1.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPaymentBatchPos", "BatchID=" + lBatchID);

                // Mode 0 books nothing; each position only gets ProcessFlag 2 and a cleared
                // ErrorText.
                while (!oRetValues.EOF)
                {
                    sSql = "ErrorText=NULL,ProcessFlag=2";
                    DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatchPos", sSql, "PosID=" + oRetValues["PosID"].lValue);
                    oRetValues.MoveNext();
                }
            }

            //Den Status des Stapels auf "Verbucht" setzen
            sSql = "BatchState=-1";
            sSql += ",BookingDate=" + dtBookingDate.gs2Sql();
            // This update is reached for every booking mode, once all positions have been handled.
            DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatches", sSql, "BatchID=" + lBatchID);

            // True is returned only after a successful commit; a failed commit adds an error and
            // returns false.
            if (!oClientInfo.oDataConn.gbCommitTrans(oClientInfo))
            {
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Abschließen der Transaktion."));
                return false;
            }

            return true;
        }
    }
}
