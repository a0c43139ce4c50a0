/*
 * Runs a direct-debit proposal batch inside one database transaction. It checks the inputs, then
 * deletes batch positions that are unflagged, orphaned or of the wrong SEPA advice type. Next it
 * raises a before-event that can veto the run, and either books each remaining position as a
 * payment on its open item or just marks it processed. Finally it sets the batch state to -1. The
 * shorter overloads only supply defaults and funnel into the eleven-parameter overload, which does
 * all the work.
 */
using System;
using System.Text;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.OpenItems.TransferAccounting.FMS;
using dorrador.BusinessTasks.OpenItems.Accounting;
using dorrador.BusinessTasks.Accounting.PaymentSEPA;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Accounting.PaymentProposal
{
    public class DebitAdviceProposalProcess
    {
        /// <summary>
        /// Passes DataTypeFunctions.dtNull as due date, so the main overload leaves the batch's
        /// DueDate column untouched.
        /// </summary>
        public static bool gbProcessProposalBatch(ClientInfo oClientInfo, int lBatchID, int lBankAccountID, int lOutputType, int lBookingMode, DateTime dtBookingDate)
        {
            return gbProcessProposalBatch(oClientInfo, lBatchID, lBankAccountID, lOutputType, lBookingMode, dtBookingDate, DataTypeFunctions.dtNull);
        }

        /// <summary>
        /// Defaults the combine setting to 0 before delegating.
        /// </summary>
        public static bool gbProcessProposalBatch(ClientInfo oClientInfo, int lBatchID, int lBankAccountID, int lOutputType, int lBookingMode, DateTime dtBookingDate, DateTime dtDueDate)
        {
            return gbProcessProposalBatch(oClientInfo, lBatchID, lBankAccountID, lOutputType, lBookingMode, dtBookingDate, dtDueDate, 0);
        }

        /// <summary>
        /// This overload has no output type parameter; it reads the configured one from
        /// DebitAdviceBaseData and passes it on.
        /// </summary>
        public static bool gbProcessProposalBatch(ClientInfo oClientInfo, int lBatchID, int lBankAccountID, int lBookingMode, DateTime dtBookingDate, DateTime dtDueDate, int lCombineItems)
        {
            int lOutputType = DebitAdviceBaseData.lOutputType(oClientInfo);
            return gbProcessProposalBatch(oClientInfo, lBatchID, lBankAccountID, lOutputType, lBookingMode, dtBookingDate, dtDueDate, lCombineItems);
        }

        public static bool gbProcessProposalBatch(ClientInfo oClientInfo, int lBatchID, int lBankAccountID, int lOutputType, int lBookingMode, DateTime dtBookingDate, DateTime dtDueDate, int lCombineItems)
        {
            return gbProcessProposalBatch(oClientInfo, lBatchID, lBankAccountID, lOutputType, lBookingMode, dtBookingDate, dtDueDate, lCombineItems, false);
        }

        /// <summary>
        /// Defaults bKonfipay to false, so the SEPA position filter below applies only when
        /// lOutputType is 2.
        /// </summary>
        public static bool gbProcessProposalBatch(ClientInfo oClientInfo, int lBatchID, int lBankAccountID, int lOutputType, int lBookingMode, DateTime dtBookingDate, DateTime dtDueDate, int lCombineItems, bool bIgnoreErrors)
        {
            return gbProcessProposalBatch(oClientInfo, lBatchID, lBankAccountID, lOutputType, lBookingMode, dtBookingDate, dtDueDate, lCombineItems, bIgnoreErrors, false);
        }

        /// <summary>
        /// Defaults lSEPAAdviceType to 2. The main overload treats any value other than 1 as the
        /// branch that keeps bank data with advice type 0, 2 or NULL.
        /// </summary>
        public static bool gbProcessProposalBatch(ClientInfo oClientInfo, int lBatchID, int lBankAccountID, int lOutputType, int lBookingMode, DateTime dtBookingDate, DateTime dtDueDate, int lCombineItems, bool bIgnoreErrors, bool bKonfipay)
        {
            return gbProcessProposalBatch(oClientInfo, lBatchID, lBankAccountID, lOutputType, lBookingMode, dtBookingDate, dtDueDate, lCombineItems, bIgnoreErrors, bKonfipay, 2);
        }

        /// <summary>
        /// Returns true only after a successful commit. Checks before the transaction opens just
        /// add an error and return. Later failures roll back first, except a failed commit, which
        /// only adds an error.
        /// </summary>
        public static bool gbProcessProposalBatch(ClientInfo oClientInfo, int lBatchID, int lBankAccountID, int lOutputType, int lBookingMode, DateTime dtBookingDate, DateTime dtDueDate, int lCombineItems, bool bIgnoreErrors, bool bKonfipay, int lSEPAAdviceType)
        {

            string sSql, sClause;
            if (lBatchID == 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler bei der Übergabe der Stapel-Kennung."));
                return false;
            }
            if (lOutputType == 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler bei der Übergabe des Ausgabeformats."));
                return false;
            }
            if (lBankAccountID == 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie eine Hausbank an."));
                return false;
            }
            // A booking date is required only when booking is requested. With lBookingMode 0 the
            // date is not validated but is still written to the batch at the end.
            if (lBookingMode != 0)
            {
                if (!DataTypeFunctions.gbDate(dtBookingDate))
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie ein gültiges Buchungsdatum an."));
                    return false;
                }
            }

            sClause = "BatchID=" + lBatchID.ToString();
            // BatchState=-1 is what this method writes on success, so a batch can be executed only
            // once.
            if (DataMethods.gbDBExists(oClientInfo, "1", "tdDebitAdviceBatches", sClause.gsClauseAnd("BatchState=-1"), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Der Stapel wurde bereits ausgeführt."));
                return false;
            }

            // Everything from here on, including the position deletions, belongs to this
            // transaction and is undone by a rollback.
            if (!oClientInfo.oDataConn.gbBeginTrans(oClientInfo))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Öffnen der Transaktion."));
                return false;
            }

            // The LEFT JOIN means a position whose open item no longer exists has oi.OpenItemID
            // NULL and is deleted along with positions whose ProcessFlag is 0 or NULL.
            System.Text.StringBuilder oSB = new System.Text.StringBuilder("DELETE FROM tdDebitAdviceBatchPos FROM tdDebitAdviceBatchPos pbp LEFT JOIN");
            oSB.Append(" tdOpenItemsDebtMain oi ON pbp.OpenItemID = oi.OpenItemID");
            oSB.Append(" WHERE (ProcessFlag=0 OR ProcessFlag IS NULL OR oi.OpenItemID IS NULL) AND pbp.BatchID=");
            oSB.Append(lBatchID);
            DataMethods2.glDBExecute(oClientInfo, oSB.ToString());

			// For the SEPA path, positions are narrowed to bank data matching the requested advice
			// type. The INNER JOIN means positions without a matching tdBankData row are never
			// deleted here.
			if (bKonfipay || lOutputType == 2)
            {
                // With lSEPAAdviceType 1 the batch is stamped 1 and every position whose bank
                // advice type is not 1 is removed. With type 2, for example, the else branch
                // stamps 0 and keeps bank types 0, 2 and NULL.
                if (lSEPAAdviceType == 1)
                {
                    DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatches", "SEPAAdviceType=1", sClause);
                    oSB = new System.Text.StringBuilder("DELETE FROM tdDebitAdviceBatchPos FROM tdDebitAdviceBatchPos p INNER JOIN");
                    oSB.Append(" tdBankData b ON b.BankDataID=p.CustomerBankID");
                    oSB.Append(" WHERE b.SEPAAdviceType<>1 AND p.BatchID=");
                    oSB.Append(lBatchID);
                }
                else
                {
                    DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatches", "SEPAAdviceType=0", sClause);
                    oSB = new System.Text.StringBuilder("DELETE FROM tdDebitAdviceBatchPos FROM tdDebitAdviceBatchPos p INNER JOIN");
                    oSB.Append(" tdBankData b ON b.BankDataID=p.CustomerBankID");
                    oSB.Append(" WHERE ISNULL(b.SEPAAdviceType,0) NOT IN (0,2) AND p.BatchID=");
                    oSB.Append(lBatchID);
                }
                DataMethods2.glDBExecute(oClientInfo, oSB.ToString());
            }

            // Only a real date updates DueDate; the dtNull default from the shorter overloads
            // skips this.
            if (DataTypeFunctions.gbDate(dtDueDate))
                DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatches", "DueDate=" + dtDueDate.gs2Sql(), sClause);


            //Batch-Ausführungsereignis aufrufen
            DynamicObject oDyn = new DynamicObject();
            // The event handler receives all run parameters and can report failure by setting an
            // Error property on this object.
            oDyn.set_Prop("BatchID", lBatchID);
            oDyn.set_Prop("BankAccountID", lBankAccountID);
            oDyn.set_Prop("OutputType", lOutputType);
            oDyn.set_Prop("BookingMode", lBookingMode);
            oDyn.set_Prop("BookingDate", dtBookingDate);
            oDyn.set_Prop("CombineOpenItems", lCombineItems);
            oDyn.set_Prop("IgnoreErrors", bIgnoreErrors);
            oDyn.set_Prop("Konfipay", bKonfipay);
            oDyn.set_Prop("SEPAAdviceType", lSEPAAdviceType);
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "DebitAdviceProposal", "ProcessProposalBatch", "", oDyn);
            // A handler error aborts and rolls back unless bIgnoreErrors is set, in which case the
            // run continues regardless.
            if (!bIgnoreErrors && oDyn.get_bProp("Error", false))
            {
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                return false;
            }

            // Konten ermitteln
            if (lBookingMode != 0)
            {
                string sBookingNumber;

                int lAccountNumber;
                // Booking mode 2 books against the bank's impersonal account. Any other nonzero
                // mode uses the cash-transfer account.
                if (lBookingMode == 2)
                {
                    lAccountNumber = DataMethods.glGetDBValue(oClientInfo, "ImpersonalAccountID", "tdBankAccounts ba INNER JOIN tdImpersonalAccounts ia ON ia.AccountID=ba.ImpersonalAccountID", "BankAccountID=" + lBankAccountID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // When bIgnoreErrors is true, a missing account does not stop the run and
                    // bookings proceed with account number 0.
                    if (lAccountNumber == 0)
                    {
                        if (!bIgnoreErrors)
                        {
                            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Das Sachkonto für die Hausbank konnte nicht ermittelt werden."));
                            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                            return false;
                        }
                    }
                }
                else
                {
                    // The debit-advice-specific transfer account is tried first; the general
                    // CashTransferAccountID is only the fallback when that lookup yields 0.
                    lAccountNumber = DataMethods.glGetDBValue(oClientInfo, "DebitAdviceCashTransferAccountID", "tdBankAccounts ba INNER JOIN tdImpersonalAccounts ia ON ia.AccountID=ba.CashTransferAccountID", "BankAccountID=" + lBankAccountID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (lAccountNumber == 0)
                        lAccountNumber = DataMethods.glGetDBValue(oClientInfo, "CashTransferAccountID", "tdBankAccounts ba INNER JOIN tdImpersonalAccounts ia ON ia.AccountID=ba.CashTransferAccountID", "BankAccountID=" + lBankAccountID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (lAccountNumber == 0)
                    {
                        if (!bIgnoreErrors)
                        {
                            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Das Sachkonto Geldtransit Lastschriften für die Hausbank konnte nicht ermittelt werden."));
                            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                            return false;
                        }
                    }
                }

                // The batch number is the default booking number for every position, unless the
                // per-row setting below replaces it.
                int lBookDivID = DataMethods.glGetDBValue(oClientInfo, "DivisionNumber", "tdDebitAdviceBatches", sClause, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                sBookingNumber = DataMethods.gsGetDBValue(oClientInfo, "BatchNumber", "tdDebitAdviceBatches", sClause, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                Recordset rsGiro = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDebitAdviceBatchPos", sClause, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // The FMS edition check selects which booking routine is used for every position
                // in the loop.
                bool bFMS = Editions.gbCheckDBEditions(oClientInfo, "FMS");
                while (!rsGiro.EOF)
                {
                    // With booking number type 1, each position is booked under its own open item
                    // number instead of the batch number.
                    if (DebitAdviceBaseData.lBookingNumberType(oClientInfo) == 1)
                        sBookingNumber = DataMethods.gsGetDBValue(oClientInfo, "OpenItemNr", "tdOpenItemsDebtMain", "OpenItemID=" + rsGiro["OpenItemID"].lValue.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                    bool bSuccess;
                    if (bFMS)
                        bSuccess = OpenItemBooking.gbBookPaymentDebt(oClientInfo, rsGiro["OpenItemID"].lValue, dtBookingDate, rsGiro["CurrUnit"].sValue, rsGiro["DebitAdviceAmount"].cValue, rsGiro["CashDiscountAmount"].cValue, rsGiro["SetCompleted"].bValue, lAccountNumber, sBookingNumber, lBookDivID, rsGiro["CompletedAccountID"].lValue, false, rsGiro["BookingText"].sValue, dtBookingDate);
                    else
                        bSuccess = OIDebtAccounting.gbAddPaymentEx(oClientInfo, rsGiro["OpenItemID"].lValue, dtBookingDate, rsGiro["CurrUnit"].sValue, rsGiro["DebitAdviceAmount"].cValue, rsGiro["CashDiscountAmount"].cValue, rsGiro["SetCompleted"].bValue, lAccountNumber, sBookingNumber);

                    // Successful positions are flagged 2 with the error text cleared. The commit
                    // makes these updates permanent only if every later position also books.
                    if (bSuccess)
                    {
                        sSql = "ErrorText=NULL,ProcessFlag=2";
                        DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatchPos", sSql, "PosID=" + rsGiro["PosID"].lValue.ToString());
                    }
                    else
                    {
                        // One failing position aborts the whole batch. The rollback comes first,
                        // so the ProcessFlag 3 and ErrorText written next happen after it and are
                        // not discarded by it.
                        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                        string sErrText = oClientInfo.oErrors.sErrText();
                        // Falls back to a generic translated message when the booking routine left
                        // no error text.
                        if (sErrText.bIsNullOrEmpty())
                            sErrText = Dictionary.gsTranslate(oClientInfo, "Fehler beim Verbuchen des Offenen Posten");
                        sSql = "ErrorText=" + DataTools.gsStr2Sql(sErrText) + " ,ProcessFlag=3";
                        DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatchPos", sSql, "PosID=" + rsGiro["PosID"].lValue.ToString());
                        return false;
                    }
                    rsGiro.MoveNext();

                }
            }
            else
            {
                // Einzug ohne Buchung, Einzüge als erfolgreich markieren
                Recordset rsGiro = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDebitAdviceBatchPos", sClause, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // With booking mode 0 no payments are posted; every remaining position is simply
                // marked processed.
                while (!rsGiro.EOF)
                {
                    {
                        sSql = "ErrorText=NULL,ProcessFlag=2";
                        DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatchPos", sSql, "PosID=" + rsGiro["PosID"].lValue.ToString());
                    }
                    rsGiro.MoveNext();
                }
            }

            // Status des Buchungslaufs setzen
            sSql = "BatchState=-1,BookingDate=" + dtBookingDate.gs2Sql();
            DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatches", sSql, sClause);

            // If the commit fails, no rollback is attempted here and only a translated error is
            // added before returning false.
            if (!oClientInfo.oDataConn.gbCommitTrans(oClientInfo))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Abschließen der Transaktion."));
                return false;
            }

            return true;
        }
    }
}
