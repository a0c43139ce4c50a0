/*
 * Prepares the balance carry-forward booking session that closes a fiscal year for the current
 * division. glStartCarryBooking first checks that the profit, loss and carry account settings
 * exist. It then looks for the year's earlier session. If that session was already fixed, its
 * positions are reversed in a new cancel session and a fresh session is created. If it was not
 * fixed, the positions of the kinds selected by bAcc, bDebt and bCred are undone and deleted, and
 * the same session is reused. It then adds the profit-or-loss carry position, creates a task
 * pointing at the session, and stores client values that CarryBookingProcessAcc reads.
 * gbCompleteCarryBooking records the result and stores the session ID per year and division, which
 * is where glStartCarryBooking looks first on the next run.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks;
using dorrador.BusinessTasks.Base.General;
using dorrador.BusinessTasks.Accounting.Main;

using Extensions = dorrador.Sys.Data.Extensions;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
namespace dorrador.BusinessTasks.Accounting.AccountingYearClose
{
    public class CarryBookingProcess
    {

        /// <summary>
        /// Returns the ID of the session that receives the carry positions, or 0 on any error, with
        /// messages added to oClientInfo.oErrors. A setting value of 0 means the account is not
        /// configured. All three settings are checked before returning, so every missing one is
        /// reported in the same call instead of only the first.
        /// </summary>
        public static int glStartCarryBooking(ClientInfo oClientInfo, int lFiscalYear, int lJournalID, bool bAcc, bool bDebt, bool bCred)
        {
            bool bError = false; int i;
            int lDefaultDivision = oClientInfo.oClientProperties.lDivisionNr;
            int lDefaultAccountProfit = GeneralProperties.glGetGeneralProperty(oClientInfo, "Accounting_DefaultAccountProfit", 0, lDefaultDivision, 0);
            if (lDefaultAccountProfit == 0)
            {
                string sMessage = Dictionary.gsTranslate(oClientInfo, "Sie haben in den Grundlagen noch kein Konto für den Gewinnvortrag hinterlegt.");
                oClientInfo.oErrors.bAdd(sMessage);
                bError = true;
            }

            int lDefaultAccountLost = GeneralProperties.glGetGeneralProperty(oClientInfo, "Accounting_DefaultAccountLost", 0, lDefaultDivision, 0);
            if (lDefaultAccountLost == 0)
            {
                string sMessage = Dictionary.gsTranslate(oClientInfo, "Sie haben in den Grundlagen noch kein Konto für den Verlustvortrag hinterlegt.");
                oClientInfo.oErrors.bAdd(sMessage);
                bError = true;
            }

            int lDefaultAccountCarry = GeneralProperties.glGetGeneralProperty(oClientInfo, "Accounting_DefaultAccountImpersonal", 0, lDefaultDivision, 0);
            if (lDefaultAccountCarry == 0)
            {
                string sMessage = Dictionary.gsTranslate(oClientInfo, "Es wurde kein Saldovortragskonto gefunden.");
                oClientInfo.oErrors.bAdd(sMessage);
                bError = true;
            }
            if (bError)
                return 0;

            // Looks first for the division-specific session record. If there is none, it falls
            // back to the booking session in tdYearsClosed, which is filtered by year only.
            int lSessionID = DataMethods.glGetDBValue(oClientInfo, "SessionID", "tdYearsCloseSessions", "YearNumber=" + lFiscalYear + " AND DivisionNr=" + lDefaultDivision);
            if (lSessionID == 0)
                lSessionID = DataMethods.glGetDBValue(oClientInfo, "BookingSessionID", "tdYearsClosed", "YearNumber=" + lFiscalYear);

            // den Status der Sitzung ermitteln, um zu sehen, ob die Sitzung verbucht wurde
            string sWhere = "SessionID=" + lSessionID;
            // Reads IsFixed and BookingPeriod of the found session. If no session row exists, the
            // ID is reset to 0 so that a new session is created further down.
            FastRecordset oTmpRst = DataMethods.gfrsGetFastRecordset(oClientInfo, "IsFixed,BookingPeriod", "tdBookingSessions", sWhere);
            if (oTmpRst.EOF) lSessionID = 0;

            if (lSessionID != 0)
            {
                int lErrors = 0;
                string sAllErrors = null;
                // IsFixed decides the path. A fixed session's positions can only be reversed by
                // cancel bookings, while an unfixed session can have its positions undone and
                // deleted directly.
                bool bIsFixed = oTmpRst[0].bValue;
                //Es war ein vorhergehender Aufruf der Buchungs-Session vorhanden. Diese wurde jedoch schon verbucht.
                if (bIsFixed)
                {
                    int lSessionPeriod = oTmpRst[1].lValue;
                    // The cancel session and the new session are both dated in the first open
                    // period after the old session's period. A result of 0 means no period is
                    // open, and the method stops.
                    int lBookingPosPeriod = Period.glGetNextOpenPeriod(oClientInfo, lSessionPeriod);
                    if (lBookingPosPeriod == 0)
                    {
                        string sMessage = Dictionary.gsTranslate(oClientInfo, "Beim Zurücksetzen des alten Stapels sind Fehler aufgetreten.");
                        oClientInfo.oErrors.bAdd(0, sMessage + StringFunctions.vbCrLf(), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, -1);
                        return 0;
                    }
                    System.DateTime dtBookingDateCancel = Period.gdtPeriod2Date(oClientInfo, lBookingPosPeriod, true);

                    // sWhere still filters by the old session ID, so this lists the old session's
                    // positions in PosID order.
                    oTmpRst = DataMethods.gfrsGetFastRecordset(oClientInfo, "PosID", "tdBookingSessionPos", sWhere, "", "PosID");
                    if (!oTmpRst.EOF)
                    {
                        //neue Session anlegen, um alles zu stornieren
                        string sSessionDescCancel = Dictionary.gsTranslate(oClientInfo, "Storno Saldenvortragsbuchungen") + " " + lFiscalYear + " " + Entities.gsGetEntityDesc(oClientInfo, "Divisions", lDefaultDivision) + " " + dtBookingDateCancel.ToShortDateString();
                        int lSessionIDCancel = mlCreateNewSession(oClientInfo, lJournalID, sSessionDescCancel, dtBookingDateCancel, lBookingPosPeriod);
                        if (lSessionIDCancel == 0) return 0;

                        while (!oTmpRst.EOF)
                        {
                            int lPosID = oTmpRst[0].lValue;
                            SessionPos oNewPos = null;
                            // lCancel builds a reversing position in oNewPos inside the cancel
                            // session. The position counts as an error if the call returns 0,
                            // leaves oNewPos null, or processing the new position fails. Only the
                            // first error text is kept in sAllErrors.
                            int lResultNewPos = SessionPos.lCancel(oClientInfo, lPosID, ref oNewPos, lSessionIDCancel, dtBookingDateCancel, lBookingPosPeriod);
                            if (!(lResultNewPos != 0 && oNewPos != null && oNewPos.bProcess(oClientInfo)))
                            {
                                lErrors++;
                                if (string.IsNullOrEmpty(sAllErrors)) sAllErrors = oClientInfo.oErrors.sErrText();
                            }
                            oTmpRst.MoveNext();
                        }
                        // Session stornieren
                        if (lErrors == 0)
                        {
                            // The cancel session is fixed only when every reversal succeeded. If
                            // fixing fails, a task asks the user to process the cancel session
                            // instead of aborting the run.
                            if (!SessionMethods.gbFixSession(oClientInfo, lSessionIDCancel))
                                mCreateTask(oClientInfo, lSessionIDCancel, Dictionary.gsTranslate(oClientInfo, "Bitte verarbeiten Sie die Saldovortrags-Buchungssitzung (Storno)."));
                        }
                    }

                    // The new carry session reuses the cancel date and period. Its ID replaces
                    // lSessionID, so the code below books into it rather than into the fixed
                    // session. After reversal errors lSessionID keeps the old ID, but the error
                    // block below then returns 0.
                    if (lErrors == 0) // Neue Stapel erstellen für den Saldovortrag mit Aufruf über das Task
                    {
                        string sSessionDesc = Dictionary.gsTranslate(oClientInfo, "Saldovortrag") + " " + lFiscalYear + " " + Entities.gsGetEntityDesc(oClientInfo, "Divisions", oClientInfo.oClientProperties.lDivisionNr) + " " + dtBookingDateCancel.ToShortDateString();
                        lSessionID = mlCreateNewSession(oClientInfo, lJournalID, sSessionDesc, dtBookingDateCancel, lBookingPosPeriod);
                    }
                }
                else // versionierte Buchungen zurücksetzen 
                {
                    //gefilterte Sitzung löschen
                    if (bAcc)
                    {
                        // Only positions of the kinds selected by the flags are removed. Type 1
                        // must be on both the debit and the credit side, while types 2 and 3 below
                        // match on either side. Positions of unselected kinds stay in the session,
                        // which is then reused.
                        oTmpRst = DataMethods.gfrsGetFastRecordset(oClientInfo, "PosID", "tdBookingSessionPos", Extensions.gsClauseAnd(sWhere, "DebitAccountType=1 AND CreditAccountType=1"), "", "PosID");
                        while (!oTmpRst.EOF)
                        {
                            int lPosID = oTmpRst[0].lValue;
                            SessionPos oTmpPos = new SessionPos();
                            // Each position is loaded, its processing is undone, and then it is
                            // deleted. The && short-circuits, so a failed step skips the remaining
                            // steps and counts as one error.
                            if (!(oTmpPos.bLoad(oClientInfo, lPosID, true) && oTmpPos.bUndoProcess(oClientInfo) && SessionPos.bDelete(oClientInfo, lPosID)))
                            {
                                lErrors++;
                                if (string.IsNullOrEmpty(sAllErrors)) sAllErrors = oClientInfo.oErrors.sErrText();
                            }
                            oTmpRst.MoveNext();
                        }
                    }
                    if (bDebt)
                    {
                        oTmpRst = DataMethods.gfrsGetFastRecordset(oClientInfo, "PosID", "tdBookingSessionPos", Extensions.gsClauseAnd(sWhere, "(DebitAccountType=2 OR CreditAccountType=2)"), "", "PosID");
                        while (!oTmpRst.EOF)
                        {
                            int lPosID = oTmpRst[0].lValue;
                            SessionPos oTmpPos = new SessionPos();
                            if (!(oTmpPos.bLoad(oClientInfo, lPosID, true) && oTmpPos.bUndoProcess(oClientInfo) && SessionPos.bDelete(oClientInfo, lPosID)))
                            {
                                lErrors++;
                                if (string.IsNullOrEmpty(sAllErrors)) sAllErrors = oClientInfo.oErrors.sErrText();
                            }
                            oTmpRst.MoveNext();
                        }
                    }
                    if (bCred)
                    {
                        oTmpRst = DataMethods.gfrsGetFastRecordset(oClientInfo, "PosID", "tdBookingSessionPos", Extensions.gsClauseAnd(sWhere, "(DebitAccountType=3 OR CreditAccountType=3)"), "", "PosID");
                        while (!oTmpRst.EOF)
                        {
                            int lPosID = oTmpRst[0].lValue;
                            SessionPos oTmpPos = new SessionPos();
                            if (!(oTmpPos.bLoad(oClientInfo, lPosID, true) && oTmpPos.bUndoProcess(oClientInfo) && SessionPos.bDelete(oClientInfo, lPosID)))
                            {
                                lErrors++;
                                if (string.IsNullOrEmpty(sAllErrors)) sAllErrors = oClientInfo.oErrors.sErrText();
                            }
                            oTmpRst.MoveNext();
                        }
                    }
                }
                // Any reset error aborts the whole run. The count replaces $1$, so 3 failed
                // positions gives a message with "3", followed by the first collected error text.
                if (lErrors > 0)
                {
                    string sMessage = Dictionary.gsTranslate(oClientInfo, "Beim Zurücksetzen des alten Stapels sind $1$ Fehler aufgetreten.");
                    sMessage = StringFunctions.Replace(sMessage, "$1$", lErrors, true);
                    oClientInfo.oErrors.bAdd(sMessage);
                    if (!string.IsNullOrEmpty(sAllErrors))
                    {
                        oClientInfo.oErrors.bAdd(StringFunctions.vbCrLf() + sAllErrors + "...");
                    }
                    bError = true;
                }
            }
            if (bError) return 0;
            // Reaching here with 0 means no usable earlier session was found, so a session is
            // created in the first open period of the following year.
            if (lSessionID == 0)
                i = mlCreateSession(oClientInfo, lFiscalYear, lJournalID);
            else
                i = lSessionID;

            if (i == 0) return 0;

            //Buchungssätze zur Sitzung anlegen
            // Gewinnverlustvortrag
            if (bAcc)
            {
                // Adds the single profit-or-loss carry position, only when bAcc is set. On failure
                // the message is also stored as the year's check message, and if storing fails a
                // second error is added.
                if (!mbAddProfitAndLost(oClientInfo, i, lFiscalYear, lDefaultAccountCarry, lDefaultAccountProfit, lDefaultAccountLost))
                {
                    string sMessage = Dictionary.gsTranslate(oClientInfo, "Bei dem Erstellen des Gewinn- /Verlustvortrages ist ein Fehler aufgetreten.");
                    oClientInfo.oErrors.bAdd(sMessage);
                    if (!FunctionsCheck.gbSetCheckMessage(oClientInfo, lFiscalYear, "CheckBookings", sMessage, false))
                    {
                        sMessage = Dictionary.gsTranslate(oClientInfo, "Fehler beim durchfüheren der Abschlußbuchungen $1$");
                        sMessage = StringFunctions.Replace(sMessage, "$1$", lFiscalYear, true);
                        oClientInfo.oErrors.bAdd(sMessage);
                    }
                    bError = true;
                }
            }
            if (bError) return 0;

            // This runs even when bAcc is false, so the session always gets a task, as long as no
            // earlier error returned 0.
            mCreateTask(oClientInfo, i, Dictionary.gsTranslate(oClientInfo, "Bitte verarbeiten Sie die Saldovortrags-Buchungssitzung."));

            //Starten des Servers zum Erstellen der automatischen Buchungssätze
            int lSettingsDefaultAccountDebit = GeneralProperties.glGetGeneralProperty(oClientInfo, "Accounting_DefaultAccountDebit", 0, lDefaultDivision, 0);
            int lSettingsDefaultAccountCredit = GeneralProperties.glGetGeneralProperty(oClientInfo, "Accounting_DefaultAccountCredit", 0, lDefaultDivision, 0);
            // CarryBooking_Count starts at 1 because the profit/loss position uses document number
            // suffix " 1". The per-account positions booked by CarryBookingProcessAcc therefore
            // continue from 2. AccountCarry is read back in its bOpenBatch.
            ClientValues.gbSetClientValue(oClientInfo, "CarryBooking_Count", 1);
            ClientValues.gbSetClientValue(oClientInfo, "CarryBooking_AccountCarry", lDefaultAccountCarry);
            ClientValues.gbSetClientValue(oClientInfo, "CarryBooking_DefaultAccountDebit", lSettingsDefaultAccountDebit);
            ClientValues.gbSetClientValue(oClientInfo, "CarryBooking_DefaultAccountCredit", lSettingsDefaultAccountCredit);
            return i;
        }


        /// <summary>
        /// Creates a task for the current user, dated and due today. Its command "BookingSessions;"
        /// plus the session ID points the user at the session to process.
        /// </summary>
        internal static void mCreateTask(ClientInfo oClientInfo, int lSessionID, string sTaskDesc)
        {
            Task oNewTask = new Task();
            oNewTask.gbNew(oClientInfo);
            oNewTask.oMember.set_Prop("UserName", oClientInfo.oClientProperties.sCurrentUser);
            oNewTask.oMember.set_Prop("TaskDesc", sTaskDesc);
            oNewTask.oMember.set_Prop("TaskDate", System.DateTime.Today);
            oNewTask.oMember.set_Prop("TaskDueDate", System.DateTime.Today);
            oNewTask.oMember.set_Prop("TaskType", 2);
            oNewTask.oMember.set_Prop("TaskCommand", "BookingSessions;" + lSessionID);
            oNewTask.oMember.set_Prop("CreatorName", oClientInfo.oClientProperties.sCurrentUser);
            oNewTask.glSave(oClientInfo, false, false);

        }

        private static int mlCreateSession(ClientInfo oClientInfo, int lFiscalYear, int lJournalID)
        {
            return mlCreateSession(oClientInfo, lFiscalYear, lJournalID, 0);
        }

        /// <summary>
        /// Period numbers are the year followed by three digits. For fiscal year 17 and lPeriod 0,
        /// the result is 18001, the first period of the next year.
        /// </summary>
        private static int mlCreateSession(ClientInfo oClientInfo, int lFiscalYear, int lJournalID, int lPeriod)
        {
            //erste Periode des neuen Geschäftsjahres ermitteln
            if (lPeriod == 0)
                lPeriod = DataTypeFunctions.glCInt((lFiscalYear + 1).ToString() + "001");
            // The period must exist in tdPeriods, otherwise the next fiscal year has not been
            // created and 0 is returned. After that, the code moves forward to the first open
            // period and returns 0 if there is none.
            if (!DataMethods.gbDBExists(oClientInfo, "Period", "tdPeriods", "Period=" + lPeriod))
            {
                string sMessage = Dictionary.gsTranslate(oClientInfo, "Das Geschäftsjahr wurde noch nicht angelegt.");
                oClientInfo.oErrors.bAdd(sMessage);
                return 0;
            }
            lPeriod = Period.glGetNextOpenPeriod(oClientInfo, lPeriod);
            if (lPeriod == 0)
            {
                return 0;
            }
            System.DateTime dtBookingDate = Period.gdtPeriod2Date(oClientInfo, lPeriod, true);
            //Stapel anlegen
            string sDescSession = Dictionary.gsTranslate(oClientInfo, "Saldovortrag") + " " + lFiscalYear + " " + Entities.gsGetEntityDesc(oClientInfo, "Divisions", oClientInfo.oClientProperties.lDivisionNr);
            bool bLocked = false;
            // Uses the same session kind value 6 and immediate processing as mlCreateNewSession.
            // bLocked is only required by the ref parameter and is not read afterwards.
            return SessionMethods.glCreateNewSession(oClientInfo, sDescSession, 6, oClientInfo.oClientProperties.lDivisionNr, lJournalID, dtBookingDate, lPeriod, "", ref bLocked, wfEnumProcessTypes.wfProcessTypeImmediate,true);
        }

        /// <summary>
        /// Inserts a session with an explicit booking date, period and immediate processing, and
        /// sets the journal only when lJournalID is nonzero. Returns the new SessionID, or 0 if the
        /// insert fails.
        /// </summary>
        private static int mlCreateNewSession(ClientInfo oClientInfo, int lJournalID, string sDesc, System.DateTime dtBookingDate, int lPeriod)
        {
            Session oSession = SessionMethods.goCreateNewSession(oClientInfo, sDesc, 6);
            oSession.oMember.set_Prop("BookingDate", dtBookingDate);
            oSession.oMember.set_Prop("BookingPeriod", lPeriod);
            oSession.oMember.set_Prop("ProcessType", (int)wfEnumProcessTypes.wfProcessTypeImmediate);
            if (lJournalID != 0)
                oSession.oMember.set_Prop("BookingJournalID", lJournalID);
            if (oSession.bInsert(oClientInfo))
                return oSession.oMember.get_lProp("SessionID");
            return 0;
        }


        /// <summary>
        /// Sums this division's journal positions of account type 1 whose impersonal account type
        /// has BalanceType 0. The range runs from the start of the fiscal year's first period to
        /// the end of its last non-year-end period. The result is booked as one carry position.
        /// Returns true only if the position was saved and received a PosID.
        /// </summary>
        private static bool mbAddProfitAndLost(ClientInfo oclientinfo, int lSessionID, int lFiscalYear, int lAccountCarry, int lAccounting_DefaultAccountProfit, int lAccounting_DefaultAccountLost)
        {
            string sClause, sAllFieldList;
            Recordset oRst;
            decimal dcAmountDebit, dcAmountCredit, dcCarryAmountInternal, dcTotalAmount;
            SessionPos oPos;
            int lSessionPosID = 0;

            //Letzte Periode bestimmen               
            int lLastPeriod = DataMethods.glGetDBValue(oclientinfo, "Period", "tdPeriods",
                "YearEndPeriod=0  AND Period > " + lFiscalYear + "000 AND Period < " + lFiscalYear + "999 ORDER BY Period Desc");

            // The period query covers the range above year 000 and below year 999, for example
            // 17000 to 17999. Sorting descending puts the highest regular period first.
            int lPeriod = DataTypeFunctions.glCInt(lFiscalYear.ToString() + "001");
            System.DateTime dtPeriodStart = Period.gdtPeriod2Date(oclientinfo, lPeriod, true);
            System.DateTime dtPeriodEnd = Period.gdtPeriod2Date(oclientinfo, lLastPeriod, false);
            sClause = "tdBookingJournalPos.AccountType=1";
            sClause = DataTools.gsClauseAnd(sClause, "BookingDate>= " + DataTools.gsDate2Sql(dtPeriodStart));
            sClause = DataTools.gsClauseAnd(sClause, "tdBookingJournalPos.DivisionNr=" + oclientinfo.oClientProperties.lDivisionNr);
            sClause = DataTools.gsClauseAnd(sClause, "BookingDate<=" + DataTools.gsDate2Sql(dtPeriodEnd));
            sClause = DataTools.gsClauseAnd(sClause, "tdImpersonalAccountTypes.BalanceType=0");
            sAllFieldList = "SUM(DebitAmountInternal) AS SumDebitAmount, SUM(CreditAmountInternal) AS SumCreditAmount, SUM(BalanceCarryInternal) AS SumBalanceCarry ";
            oRst = DataMethods.grsGetDBRecordset(oclientinfo, sAllFieldList, "tdBookingJournalPos inner join tdImpersonalAccounts on tdBookingJournalPos.accountid = tdImpersonalAccounts.Accountid inner join tdImpersonalAccountTypes on tdImpersonalAccountTypes.TypeID = tdImpersonalAccounts.AccountType", sClause);

            // If the sum query returns no row, all three totals are treated as zero.
            if (oRst.EOF)
            {
                dcAmountDebit = 0;
                dcAmountCredit = 0;
                dcCarryAmountInternal = 0M;
            }
            else
            {
                dcAmountDebit = oRst[0].cValue;
                dcAmountCredit = oRst[1].cValue;
                dcCarryAmountInternal = oRst[2].cValue;
            }

            // Example: debit 1000, credit 1500 and carry 200 give -300. That takes the else branch
            // and books 300 from the carry account to the profit account. A positive total debits
            // the loss account instead. A total of exactly 0 also takes the else branch with
            // amount 0.
            dcTotalAmount = dcAmountDebit - dcAmountCredit + dcCarryAmountInternal;

            //Buchungssätze anlegen
            oPos = new SessionPos();
            oPos.bInitSessionValues(oclientinfo, lSessionID);
            int lTemplateID;
            if (dcTotalAmount > 0)
                lTemplateID = GeneralProperties.glGetGeneralProperty(oclientinfo, "AccountingYearClose_TemplateCarryLost", 0, oclientinfo.oClientProperties.lDivisionNr, 0);
            else
                lTemplateID = GeneralProperties.glGetGeneralProperty(oclientinfo, "AccountingYearClose_TemplateCarryProfit", 0, oclientinfo.oClientProperties.lDivisionNr, 0);

            if (lTemplateID != 0)
                oPos.bInitTemplateValues(oclientinfo, lTemplateID);

            // The document number is the next year plus " 1", for example "18 1" for fiscal year
            // 17. The per-account positions continue the numbering through the CarryBooking_Count
            // counter.
            oPos.oMember.set_Prop("DocumentNumber", (lFiscalYear + 1).ToString() + " 1");
            if (dcTotalAmount > 0)
            {
                oPos.oMember.set_Prop("DebitAccountType", wfEnumAccountTypes.wfAccountTypeImpersonal);
                oPos.oMember.set_Prop("DebitAccount", lAccounting_DefaultAccountLost);

                oPos.oMember.set_Prop("CreditAccountType", wfEnumAccountTypes.wfAccountTypeImpersonal);
                oPos.oMember.set_Prop("CreditAccount", lAccountCarry);
                oPos.oMember.set_Prop("BookingAmount", dcTotalAmount);

            }
            else
            {
                oPos.oMember.set_Prop("DebitAccountType", wfEnumAccountTypes.wfAccountTypeImpersonal);
                oPos.oMember.set_Prop("DebitAccount", lAccountCarry);

                oPos.oMember.set_Prop("CreditAccountType", wfEnumAccountTypes.wfAccountTypeImpersonal);
                oPos.oMember.set_Prop("CreditAccount", lAccounting_DefaultAccountProfit);


                oPos.oMember.set_Prop("BookingAmount", -1 * dcTotalAmount);
            }
            // The amount is in the internal currency of the last period. Default values come from
            // the accounts only when no template is configured for the chosen side.
            oPos.oMember.set_Prop("CurrUnit", Currencies.gsCurrUnitInternal(oclientinfo, lLastPeriod));
            if (lTemplateID == 0)
                oPos.bInitTemplateValuesFromAccounts(oclientinfo);

            if (oPos.bSave(oclientinfo, false, true))
                lSessionPosID = oPos.oMember.get_lProp("PosID");

            return lSessionPosID != 0;

        }


        /// <summary>
        /// Records the outcome of a carry run for the year. On failure it adds errors and stores
        /// the message as the year's check message. On success it sets an empty check message with
        /// the flag true. In both cases it stores lSessionID in tdYearsCloseSessions for year and
        /// division, updating an existing row or inserting a new one. Returns bOK unchanged.
        /// </summary>
        public static bool gbCompleteCarryBooking(ClientInfo oClientInfo, int lFiscalYear, int lSessionID, bool bOK)
        {
            string sMessage;
            //Fehlerbehandlung
            if (!bOK)
            {
                sMessage = Dictionary.gsTranslate(oClientInfo, "Bei dem Erstellen der Saldovorträge ist ein Fehler aufgetreten.");
                oClientInfo.oErrors.bAdd(sMessage);
                if (!FunctionsCheck.gbSetCheckMessage(oClientInfo, lFiscalYear, "CheckBookings", sMessage, false))
                {
                    sMessage = Dictionary.gsTranslate(oClientInfo, "Fehler beim Durchführen der Abschlussbuchungen $1$");
                    sMessage = StringFunctions.Replace(sMessage, "$1$", lFiscalYear, true);
                    oClientInfo.oErrors.bAdd(sMessage);
                }
            }
            if (bOK)
            {
                if (!FunctionsCheck.gbSetCheckMessage(oClientInfo, lFiscalYear, "CheckBookings",
                    "", true))
                {
                    sMessage = Dictionary.gsTranslate(oClientInfo, "Fehler bei der Prüfung der Abschlussbuchungen $1$");
                    sMessage = StringFunctions.Replace(sMessage, "$1$", lFiscalYear, true);
                    oClientInfo.oErrors.bAdd(sMessage);
                }
            }

            string sWhere = "YearNumber=" + lFiscalYear + " AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr;
            if (DataMethods.gbDBExists(oClientInfo, "SessionID", "tdYearsCloseSessions", sWhere))
                DataMethods2.glDBUpdate(oClientInfo, "tdYearsCloseSessions", "SessionID=" + lSessionID, sWhere);
            else
                DataMethods2.glDBExecute(oClientInfo, " INSERT INTO tdYearsCloseSessions(YearNumber,DivisionNr,SessionID)  VALUES (" + lFiscalYear + ", " + oClientInfo.oClientProperties.lDivisionNr + ", " + lSessionID + ")");

            return bOK;
        }


    }
}
