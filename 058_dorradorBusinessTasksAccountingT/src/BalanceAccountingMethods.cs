/*
 * Posts one reconciling entry against a customer or supplier account in a new manual session. Both
 * methods first create a session in the receivables or payables journal, then open a transaction.
 * Inside it they build one SessionPos from the session, an optional template and the given values,
 * recalculate it, attach cost accounting when the ledger account needs it, and save it. A failed
 * save rolls the transaction back and records an error, while a successful save commits. The two
 * methods differ in journal kind, error texts and which side of the booking the partner account
 * takes.
 */
using System;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Accounting.Main;



namespace dorrador.BusinessTasks.Accounting.Tools {
    public class BalanceAccountingMethods {
        /// <summary>
        /// Customer side: the general-ledger account lAccountID is debited and customer lCustomerID
        /// credited, with cAmountExternal in sCurrUnit and cAmountInternal as the internal amount.
        /// Returns false if the session cannot be created, the transaction does not start or the
        /// save fails. When session creation yields 0, this method returns without adding an error
        /// of its own.
        /// </summary>
        public static bool gbBalanceAccountingDebt(ClientInfo oClientInfo, int lCustomerID, string sCurrUnit, decimal cAmountExternal, decimal cAmountInternal, DateTime dtBookingDate, int lAccountID, int lCostCenter, int lCostObjective, int lBookingJournalID, int lBookingTemplate, string sBookingText) {
            int lSessionID = 0;
            int lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;

            string sSessionName = Dictionary.gsTranslate(oClientInfo, "Abstimmung Debitoren");
            bool bNewPeriod = false;
            // The booking period is derived from dtBookingDate here and again for the position
            // below, so session and position get the same period. A session ID of 0 means no
            // session was created.
            lSessionID = SessionMethods.glCreateNewSession(oClientInfo, sSessionName, (int)wfEnumJournalKinds.jkAccountsReceivableJournal, lDivisionNr, lBookingJournalID, dtBookingDate, Period.glDate2Period(oClientInfo, dtBookingDate), "",ref bNewPeriod, wfEnumProcessTypes.ptManual,true);
            if (lSessionID == 0)
                return false;

            // The transaction opens only after the session exists; everything from the position
            // setup to the save runs inside it.
            if (!oClientInfo.oDataConn.gbBeginTrans(oClientInfo)) {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Starten der Transaktion"));
                return false;
            }


            SessionPos oSessionPos = new SessionPos();
            oSessionPos.bInitSessionValues(oClientInfo, lSessionID);

            // A template is applied only for IDs above 0, and before the explicit properties that
            // follow, which are written after it.
            if (lBookingTemplate > 0)
                oSessionPos.bInitTemplateValues(oClientInfo, lBookingTemplate);

            oSessionPos.oMember.set_Prop("SessionID", lSessionID);
            oSessionPos.oMember.set_Prop("DivisionNr", lDivisionNr);
            // The document number is a translated label followed by the booking date in the
            // current culture's short date format.
            oSessionPos.oMember.set_Prop("DocumentNumber", Dictionary.gsTranslate(oClientInfo, "Abstimmung") + " " + dtBookingDate.ToShortDateString());  ;
            oSessionPos.oMember.set_Prop("DocumentDate", dtBookingDate);
            oSessionPos.oMember.set_Prop("BookingDate", dtBookingDate);
            oSessionPos.oMember.set_Prop("BookingPeriod", Period.glDate2Period(oClientInfo, dtBookingDate));
            oSessionPos.oMember.set_Prop("UserName", oClientInfo.oClientProperties.sCurrentUser);
            oSessionPos.oMember.set_Prop("DebitAccountType", wfEnumAccountTypes.atGLAccount);
            oSessionPos.oMember.set_Prop("DebitAccount", lAccountID);
            oSessionPos.oMember.set_Prop("CreditAccountType", wfEnumAccountTypes.atCustomer);
            oSessionPos.oMember.set_Prop("CreditAccount", lCustomerID);
            oSessionPos.oMember.set_Prop("BookingAmount", cAmountExternal);
            oSessionPos.oMember.set_Prop("BookingAmountInternal", cAmountInternal);
            // Both the foreign and the internal amount are supplied and FixCurrAmount is set,
            // before bRecalc runs on the filled position.
            oSessionPos.oMember.set_Prop("FixCurrAmount", true);
            oSessionPos.oMember.set_Prop("CurrUnit", sCurrUnit);
            if (sBookingText.bIsNotNullOrEmpty())
                oSessionPos.oMember.set_Prop("BookingText", sBookingText);


            // Recalculation runs after all properties are set and before cost accounting and
            // saving.
            oSessionPos.bRecalc(oClientInfo);

            // Cost centre and cost objective are attached only when the ledger account is flagged
            // for cost accounting; otherwise lCostCenter and lCostObjective have no effect.
            if (Main.BasicFunctions.gbAccountCostAcc(oClientInfo, lAccountID)) {
                oSessionPos.bAddCostAcc(oClientInfo, lCostCenter, lCostObjective, 0);
            }

            bool bSaveRes = oSessionPos.bSave(oClientInfo, true, true);

            // On a failed save the rollback comes before the error is recorded, and nothing is
            // committed.
            if (!bSaveRes) {
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Abstimmen der Debitoren"));
                return false;
            }

            
            oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
            return true;
        }



        /// <summary>
        /// Supplier counterpart of gbBalanceAccountingDebt, using the payables journal, with the
        /// same order of steps and the same failure paths.
        /// </summary>
        public static bool gbBalanceAccountingCred(ClientInfo oClientInfo, int lSupplierID, string sCurrUnit, decimal cAmountExternal, decimal cAmountInternal, DateTime dtBookingDate, int lAccountID, int lCostCenter, int lCostObjective, int lBookingJournalID, int lBookingTemplate, string sBookingText) {
            int lSessionID = 0;
            int lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;

            string sSessionName = Dictionary.gsTranslate(oClientInfo, "Abstimmung Kreditoren");
            bool bNewPeriod = false;
            lSessionID = SessionMethods.glCreateNewSession(oClientInfo, sSessionName, (int)wfEnumJournalKinds.jkAccountsPayableJournal, lDivisionNr, lBookingJournalID, dtBookingDate, Period.glDate2Period(oClientInfo, dtBookingDate), "", ref bNewPeriod, wfEnumProcessTypes.ptManual,true);
            if (lSessionID == 0)
                return false;

            if (!oClientInfo.oDataConn.gbBeginTrans(oClientInfo)) {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Starten der Transaktion"));
                return false;
            }


            SessionPos oSessionPos = new SessionPos();
            oSessionPos.bInitSessionValues(oClientInfo, lSessionID);

            if (lBookingTemplate > 0)
                oSessionPos.bInitTemplateValues(oClientInfo, lBookingTemplate);

            oSessionPos.oMember.set_Prop("SessionID", lSessionID);
            oSessionPos.oMember.set_Prop("DivisionNr", lDivisionNr);
            oSessionPos.oMember.set_Prop("DocumentNumber", Dictionary.gsTranslate(oClientInfo, "Abstimmung") + " " + dtBookingDate.ToShortDateString());  ;
            oSessionPos.oMember.set_Prop("DocumentDate", dtBookingDate);
            oSessionPos.oMember.set_Prop("BookingDate", dtBookingDate);
            oSessionPos.oMember.set_Prop("BookingPeriod", Period.glDate2Period(oClientInfo, dtBookingDate));
            oSessionPos.oMember.set_Prop("UserName", oClientInfo.oClientProperties.sCurrentUser);
            // Debit and credit sides are swapped relative to the customer method: the supplier is
            // debited and the ledger account credited.
            oSessionPos.oMember.set_Prop("DebitAccountType", wfEnumAccountTypes.atSupplier);
            oSessionPos.oMember.set_Prop("DebitAccount", lSupplierID);
            oSessionPos.oMember.set_Prop("CreditAccountType", wfEnumAccountTypes.atGLAccount);
            oSessionPos.oMember.set_Prop("CreditAccount", lAccountID);
            oSessionPos.oMember.set_Prop("BookingAmount", cAmountExternal);
            oSessionPos.oMember.set_Prop("BookingAmountInternal", cAmountInternal);
            oSessionPos.oMember.set_Prop("FixCurrAmount", true);
            oSessionPos.oMember.set_Prop("CurrUnit", sCurrUnit);
            if (sBookingText.bIsNotNullOrEmpty())
                oSessionPos.oMember.set_Prop("BookingText", sBookingText);

            
            oSessionPos.bRecalc(oClientInfo);

            if (Main.BasicFunctions.gbAccountCostAcc(oClientInfo, lAccountID)) {
                oSessionPos.bAddCostAcc(oClientInfo, lCostCenter, lCostObjective, 0);
            }

            bool bSaveRes = oSessionPos.bSave(oClientInfo, true, true);

            if (!bSaveRes) {
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Abstimmen der Kreditoren"));
                return false;
            }


            oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
            return true;
        }
    }
}
