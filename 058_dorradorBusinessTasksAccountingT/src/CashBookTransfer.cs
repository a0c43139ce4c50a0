/*
 * Posts the open positions of one cash book and period as booking positions in a cash book booking
 * session. It runs as a server process whose steps share state through client values.
 * bOpenServerProcess checks the period and the configuration, finds or creates the session, and
 * stores the session ID plus zeroed OK and error counters. bOpenBatch copies that ID into the
 * batch parameters, bGetItemList supplies the position IDs, bProcessItem posts one position and
 * raises a counter, and bCloseServerProcess turns the counters into a summary text. The batch
 * parameters only get a session ID after bOpenServerProcess has stored one, so that call has to
 * come first.
 */
using System;

using dorrador.Sys;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Accounting.Tools
{
    /// <summary>
    /// Parameters arrive as "CashBookID;Period", for example "7;1234005". Both methods that split
    /// them reject a string with a missing part.
    /// </summary>
    public class CashBookTransfer : IServerProcess
    {
        /// <summary>
        /// Each failed check adds a translated error to the client's error list and returns false
        /// before any client value is written. Only the success path stores the session ID and the
        /// counters.
        /// </summary>
        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            string[] aParams = StringFunctions.Split(sParams, ";");

            // UBound gives the last index, so a parameter string with fewer than two parts, cash
            // book ID and period, fails here.
            if (BasicFunctions.UBound(aParams) < 1)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler bei der Parameterübergabe."));
                return false;
            }

            int lPeriod = DataTypeFunctions.glCInt(aParams[1]);
               
            // The lock is tested before the closed state, so a period that is both locked and
            // closed reports the lock message.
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

            // The target journal comes from a general property, and 0 means it is not configured.
            int lJournalID = GeneralProperties.glGetGeneralProperty(oClientInfo, "BookingJournalIDCashBooks");
            
            // Buchungsjournal überprüfen
            if (lJournalID == 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bitte konfigurieren Sie das Buchungsjournal für die Übergabe."));
                return false;
            }

            // With continuous numbering, the numbers are drawn at transfer time. Any untransferred
            // position (BookingPosID 0 or NULL) from an earlier period of the same year therefore
            // blocks the run. The lower bound is the first four characters of the period followed
            // by "000", so period 1234005 checks periods 1234000 up to 1234004.
            if (GeneralProperties.glGetGeneralProperty(oClientInfo, "CashBookBookingNumbering") == 1)
            {
                // Vorhandene Buchungsnummern der vorigen Perioden überprüfen
                string sYear = DataTypeFunctions.glCInt(StringFunctions.Left(aParams[1], 4)).ToString();
                string sSql1 = "CashBookID=" + DataTypeFunctions.glCInt(aParams[0]) + " AND BookingPeriod<" + DataTypeFunctions.glCInt(aParams[1]) + " AND (BookingPosID=0 OR BookingPosID IS NULL) AND BookingPeriod>=" + sYear + "000";
                if (DataMethods.gbDBExists(oClientInfo, "PosID", "tdCashBookPos", sSql1))
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Es existieren noch unverbuchte Positionen vorheriger Perioden. Diese Übergabe kann daher nicht durchgeführt werden."));
                    return false;
                }
            }

            // Initialisieren der Buchungssitzung
            int lCashBookID = DataTypeFunctions.glCInt(aParams[0]);
            int lDivisionNr = DataMethods.glGetDBValue(oClientInfo, "DivisionNr", "tdCashBooks", "CashBookID=" + lCashBookID, 0);
            // The session key is type, division, journal, period and cash book. Repeated transfers
            // into the same period reuse the session found here instead of creating another one.
            string sSql = "SessionType=" + (int)Main.wfEnumSessionTypes.wfSessionCashBook + 
                " AND DivisionNr=" + lDivisionNr +
                " AND BookingJournalID=" + lJournalID +
                " AND BookingPeriod=" + lPeriod +
                " AND ReferenceID=" + lCashBookID;
            int lSessionID = DataMethods.glGetDBValue(oClientInfo, "SessionID", "tdBookingSessions", sSql);
            // A result of 0 means no session matches the key, so one is created with the same
            // values.
            if (lSessionID == 0)
            {
                // Keine Buchungssitzung vorhanden - neue Buchungssitzung erzeugen

                // Sitzungsbezeichnung erzeugen
                string sDescription;
                sDescription = Dictionary.gsTranslate(oClientInfo, "Kassenbuch") + " " + Entities.gsGetEntityDesc(oClientInfo, "CashBooks", lCashBookID) + " " + Period.gsGetPeriodCaption(oClientInfo, lPeriod);
                // The description is cut to 50 characters, so a long cash book description can
                // lose the end of the period caption.
                sDescription = StringFunctions.Left(sDescription, 50);
                Main.Session oSession;
                // The new session gets the same five key values the lookup used, so the next run
                // for this cash book and period finds it.
                oSession = Main.SessionMethods.goCreateNewSession(oClientInfo, sDescription, (Int32)Main.wfEnumSessionLoadTypes.wfEditModeNewAuto);
                oSession.oMember.set_Prop("SessionType", (int)Main.wfEnumSessionTypes.wfSessionCashBook);
                oSession.oMember.set_Prop("DivisionNr", lDivisionNr);
                oSession.oMember.set_Prop("BookingJournalID", lJournalID);
                oSession.oMember.set_Prop("ReferenceID", lCashBookID);
                oSession.oMember.set_Prop("BookingPeriod", lPeriod);
                if (!oSession.bInsert(oClientInfo))
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Erstellen der Buchungssitzung für die Übergabe."));
                    return false;
                }

                // The SessionID is read back only after bInsert has succeeded.
                lSessionID = oSession.oMember.get_lProp("SessionID");
            }

            // Sitzung muss in Änderung bleiben sollte bereits fix journalisiert sein, dann kann keine neue Übergabe erzeugt werden
            if (DataMethods.gbGetDBValue(oClientInfo, "IsFixed", "tdBookingSessions", "SessionID=" + lSessionID, false))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Diese Buchungssitzung wurde bereits journalisiert und kann daher nicht erweitert werden."));
                return false;
            }

            // SessionID in Clientvalue puffern
            ClientValues.gbSetClientValue(oClientInfo, "CashBookTransfer_SessionID", lSessionID);

            // Return value auf nicht übernommen setzen
            ClientValues.gbSetClientValue(oClientInfo, "CashBookTransfer_BookingOK", 0);
            // Both counters start at 0 for each run. bProcessItem and mSetBookingErrClientValue
            // increment them, and bCloseServerProcess reads them.
            ClientValues.gbSetClientValue(oClientInfo, "CashBookTransfer_BookingErr", 0);

            return true;
        }

        /// <summary>
        /// Returns the PosIDs of the period's untransferred positions as a semicolon-separated
        /// string, for example "17;18;25". When none match, sItemList is empty and the method still
        /// returns true. Only the exact period is listed, unlike the year-wide check in
        /// bOpenServerProcess.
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
            sSql = "CashBookID=" + DataTypeFunctions.glCInt(aParams[0]) + " AND BookingPeriod=" + DataTypeFunctions.glCInt(aParams[1]) + " AND (BookingPosID=0 OR BookingPosID IS NULL)";
            sFields = "BookingDate,PosNumber,PosID";
            oFrs = DataMethods.gfrsGetFastRecordset(oClientInfo, "PosID", "tdCashBookPos", sSql, "", sFields);
            while (!oFrs.EOF)
            {
                // The separator goes before every ID except the first.
                if (bString) oFs.bAppend(";"); else bString = true;
                // Column 0 is PosID, the field requested in the call above.
                oFs.bAppend(oFrs[0].lValue);
                oFrs.MoveNext();
            }

            sItemList = oFs.sString;
            return true;
        }

        /// <summary>
        /// Hands the session ID stored by bOpenServerProcess to the batch parameters, where
        /// bProcessItem reads it. A zero means the open step stored no ID, and the batch is
        /// refused.
        /// </summary>
        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            int lSessionID = ClientValues.glGetClientValue(oClientInfo, "CashBookTransfer_SessionID");
            if (lSessionID == 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Auslesen der Sitzungsnummer"));
                return false;
            }

            oParams.set_Prop("SessionID", lSessionID);
            return true;
        }

        /// <summary>
        /// Posts one cash book position. It loads the position with its cash book and template,
        /// fills a SessionPos from the session, the template or the accounts, numbers it, and sets
        /// dates, amounts, tax and cost allocation before saving. A failure while loading or
        /// initialising returns false after mSetBookingErrClientValue. A failed save is recorded on
        /// the position and counted, but the method still returns true.
        /// </summary>
        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
        {
            Main.SessionPos oSessionPos;
            Main.SessionPosCostAcc oSessionPosCostAcc;
            Recordset oRstCashBookPos, oRstCashBook, oRstCashBookTemplate;
            int lErrorCnt;
            
            // sItemID is one entry of the list from bGetItemList, converted here to the cash book
            // PosID.
            int lCashBookPosID = DataTypeFunctions.glCInt(sItemID);

            // Kassenbuchposition laden
            oRstCashBookPos = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCashBookPos", "PosID=" + lCashBookPosID);
            if (oRstCashBookPos.EOF)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Buchungsposition."));
                this.mSetBookingErrClientValue(oClientInfo, lCashBookPosID);
                return false;
            }

            // Kassenbuch laden
            oRstCashBook = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCashBooks", "CashBookID=" + oRstCashBookPos["CashBookID"].lValue);
            if (oRstCashBook.EOF)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Kassendaten."));
                this.mSetBookingErrClientValue(oClientInfo, lCashBookPosID);
                return false;
            }

            // Schablone laden
            oRstCashBookTemplate = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCashBookTemplates", "TemplateID=" + oRstCashBookPos["TemplateID"].lValue);
            if (oRstCashBookTemplate.EOF)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Schablone."));
                this.mSetBookingErrClientValue(oClientInfo, lCashBookPosID);
                return false;
            }

            // BookingTemplateID is the accounting template referenced by the cash book template. A
            // value of 0 moves initialisation to bInitTemplateValuesFromAccounts, after the
            // accounts are set.
            int lTemplateID = oRstCashBookTemplate["BookingTemplateID"].lValue;
            int lContraAccountID = oRstCashBookPos["ContraAccountID"].lValue;
            int lCashAccountID = oRstCashBook["AccountID"].lValue;

            // SessionPos initialisieren
            oSessionPos = new Main.SessionPos();
            // The session values come from the SessionID that bOpenBatch put into oParams.
            if (!oSessionPos.bInitSessionValues(oClientInfo, oParams.get_lProp("SessionID")))
            {
                this.mSetBookingErrClientValue(oClientInfo, lCashBookPosID);
                return false;
            }

            if (lTemplateID != 0)
            {
                // A template that cannot be applied stops this item as an error.
                if (!oSessionPos.bInitTemplateValues(oClientInfo, lTemplateID))
                {
                    this.mSetBookingErrClientValue(oClientInfo, lCashBookPosID);
                    return false;
                }
            }

            // Konten zuordnen
            oSessionPos.oMember.set_Prop("CreditAccountType", Main.wfEnumAccountTypes.wfAccountTypePrivate);
            oSessionPos.oMember.set_Prop("DebitAccountType", Main.wfEnumAccountTypes.wfAccountTypePrivate);
            // BookingDirection 1 is a receipt (the cash account is debited, as in the cash book
            // balance) and every other value is a payout. The same distinction decides the side
            // of the cost allocation below.
            if (oRstCashBookPos["BookingDirection"].lValue == 1)
            {
                // Kassabuchung = Einzahlung
                // Soll=Kasse
                // Haben=Gegenkonto 
                oSessionPos.oMember.set_Prop("DebitAccount", lCashAccountID);
                oSessionPos.oMember.set_Prop("CreditAccount", lContraAccountID);
            }
            else
            {
                // Kassabuchung = Auszahlung
                // Soll=Gegenkonto 
                // Haben=Kasse
                oSessionPos.oMember.set_Prop("DebitAccount", lContraAccountID);
                oSessionPos.oMember.set_Prop("CreditAccount", lCashAccountID);
            }

            // wenn es keine Schablonen-Werte gibt, dann müssen die Satzarten  und Steuersätze aus den Konten gelesen werden
            if (lTemplateID == 0)
            {
                // This call must stay after the account assignment above, because the accounts it
                // reads from are only set there.
                if (!oSessionPos.bInitTemplateValuesFromAccounts(oClientInfo))
                {
                    this.mSetBookingErrClientValue(oClientInfo, lCashBookPosID);
                    return false;
                }
            }

            // Session zuordnen
            oSessionPos.oMember.set_Prop("SessionID", oParams.get_lProp("SessionID"));

            // Mandant zuordnen
            oSessionPos.oMember.set_Prop("DivisionNr", oRstCashBook["DivisionNr"].lValue);

            // Sonstige Werte
            // KB-Positionsnummer sepichern
            string sPos = oRstCashBookPos["PosNumber"].sValue;

            // weiterzählen wenn die Buchungsnummern in der Kassa durchgezählt werden müssen                                                                                                                      
            if (GeneralProperties.glGetGeneralProperty(oClientInfo, "CashBookBookingNumbering") == 1)
            {
                // Wenn die KB-Buchungsposition die nächste Nummer bkeommt, ersetzen bzw neu vergeben
                if (ClientValues.glGetClientValue(oClientInfo, "CashBookTransfer_BookingErr") > 0)
                {
                    // Wenn ein Fehler vorliegt muss die Position übersrpungen werden, da sonst Lücken entstehen
                    return true;
                }
                // The number is drawn for the position's own cash book and period and replaces
                // sPos. It is written back to PosNumber only when the save succeeds. Once any
                // error has been counted in this run, the early return above gives true without
                // counting, so the remaining positions stay untransferred and neither counter
                // changes.
                sPos = CashBookPos.glGetNextNumber(oClientInfo, oRstCashBookPos["CashBookID"].lValue, oRstCashBookPos["BookingPeriod"].lValue, true).ToString();
            }

            // Number type 0 uses the whole period, any other type only its first four characters.
            // Prefix "K", period 1234005 and number 12 give "K1234005_12" or "K1234_12".
            if (GeneralProperties.glGetGeneralProperty(oClientInfo, "CashBookBookingNumberType") == 0)
                oSessionPos.oMember.set_Prop("DocumentNumber", (oRstCashBook["BookingPrefix"].sValue + oRstCashBookPos["BookingPeriod"].lValue + "_" + sPos));
            else
                oSessionPos.oMember.set_Prop("DocumentNumber", (oRstCashBook["BookingPrefix"].sValue + oRstCashBookPos["BookingPeriod"].sValue.gsLeft(4) + "_" + sPos));

            // The position's own document number is kept as the second document number of the
            // booking.
            oSessionPos.oMember.set_Prop("DocumentNumber2", oRstCashBookPos["DocumentNumber"].sValue);
            oSessionPos.oMember.set_Prop("UserName", oRstCashBookPos["UserName"].sValue);

            int lPeriod;
            DateTime dtDate, dtDocDate;

            // Buchungsperiode
            lPeriod = oRstCashBookPos["BookingPeriod"].lValue;

            // Buchungsdatum und Belegdatum
            dtDate = oRstCashBookPos["BookingDate"].dtValue;
            dtDocDate = oRstCashBookPos["DocumentDate"].dtValue;

            // Wenn das Belegdatum nicht gesetzt ist, wird das Buchungsdatum gesetzt
            if (!DataTypeFunctions.gbDate(dtDocDate))
            {
                dtDocDate = dtDate;
            }

            // Buchungsdatum in die richtige Periode übernehmen
            int lDatePeriod;
            // A booking date outside the position's period is replaced by the date gdtPeriod2Date
            // derives from that period, so BookingDate and BookingPeriod agree. The document date
            // keeps its value.
            lDatePeriod = Period.glDate2Period(oClientInfo, dtDate);
            if (lDatePeriod != lPeriod)
            {
                dtDate = Period.gdtPeriod2Date(oClientInfo, lPeriod);
            }

            // Die Kassenbuch-Position hat immer das Buchungsdatum 
            oSessionPos.oMember.set_Prop("BookingDate", dtDate);
            oSessionPos.oMember.set_Prop("BookingPeriod", lPeriod);
            oSessionPos.oMember.set_Prop("DocumentDate", dtDocDate);
            oSessionPos.oMember.set_Prop("CurrUnit", oRstCashBook["CurrUnit"].sValue);
            // The exchange rate is looked up at the booking date stored on the position, not at
            // dtDate, so a moved booking date does not change the rate.
            oSessionPos.oMember.set_Prop("CurrRate", Currencies.gdCurrRate(oClientInfo, oRstCashBookPos["BookingDate"].dtValue, oRstCashBook["CurrUnit"].sValue, true));
            oSessionPos.oMember.set_Prop("BookingAmount", oRstCashBookPos["BookingAmount"].cValue);
            oSessionPos.oMember.set_Prop("TaxAmount", oRstCashBookPos["TaxAmount"].cValue);
            oSessionPos.oMember.set_Prop("TaxKey", oRstCashBookPos["TaxKey"].lValue);
            // A receipt (direction 1 debits the cash account) bears output tax (TaxType 1), a payment input tax (2).
            oSessionPos.oMember.set_Prop("TaxType", oRstCashBookPos["BookingDirection"].lValue == 1 ? 1 : 2);

            // Kostenrechnung
            int lCostCenterID;
            int lCostObjectiveID;
            bool bCostAcc;
            lCostCenterID = oRstCashBookPos["CostCenterID"].lValue;
            lCostObjectiveID = oRstCashBookPos["CostObjectiveID"].lValue;
            // Whether the contra account takes cost accounting decides if its master data may
            // supply the cost center and objective below.
            bCostAcc = Main.BasicFunctions.gbAccountCostAcc(oClientInfo, lContraAccountID);

            // Wenn auf der Kassenbuchposition nichts erfasst ist, dann wird die Kostenrechnung aus dem Buch genommen
            if (lCostCenterID == 0)
            {
                // Each of cost center and objective falls back in this order: the position, then
                // the cash book template, then the contra account's entry in tdImpersonalAccounts
                // if that account takes cost accounting.
                lCostCenterID = oRstCashBookTemplate["CostCenter"].lValue;
                if (lCostCenterID == 0 & bCostAcc)
                    lCostCenterID = DataMethods.glGetDBValue(oClientInfo, "CostCenter", "tdImpersonalAccounts", "AccountID=" + lContraAccountID);
            }
            if (lCostObjectiveID == 0)
            {
                lCostObjectiveID = oRstCashBookTemplate["CostObjective"].lValue;
                if (lCostObjectiveID == 0 & bCostAcc)
                    lCostObjectiveID = DataMethods.glGetDBValue(oClientInfo, "CostObjective", "tdImpersonalAccounts", "AccountID=" + lContraAccountID);
            }

            // wenn eine Allokation vorhanden ist, dann muss sie zugeordnet werden
            if (lCostCenterID != 0 || lCostObjectiveID != 0)
            {
                oSessionPosCostAcc = new Main.SessionPosCostAcc();
                // bInitCreation receives the SessionPos before the allocation is added to its
                // oCostAccs.
                oSessionPosCostAcc.bInitCreation(oClientInfo, oSessionPos);
                oSessionPosCostAcc.oMember.set_Prop("CostCenter", lCostCenterID);
                oSessionPosCostAcc.oMember.set_Prop("CostObjective", lCostObjectiveID);

                // Die Allokationen sind immer für das Contra-Konto relevant, es muss das Steuerkonto abgezogen
                // werden, da auf dem Steuerkonto keine Allokation erfasst werden kann
                if (oRstCashBookPos["BookingDirection"].lValue == 0)
                {
                    oSessionPosCostAcc.oMember.set_Prop("CreditAmount", 0);
                    // The allocation amount is the gross amount minus the rounded tax, so 119.00
                    // booked with 19.00 tax allocates 100.00. Direction 0 puts it on the debit
                    // side, and any other direction, including 1, on the credit side.
                    oSessionPosCostAcc.oMember.set_Prop("DebitAmount", (oRstCashBookPos["BookingAmount"].cValue - Currencies.gcCurrRound(oClientInfo, oRstCashBookPos["TaxAmount"].cValue)));
                }
                else
                {
                    oSessionPosCostAcc.oMember.set_Prop("DebitAmount", 0);
                    oSessionPosCostAcc.oMember.set_Prop("CreditAmount", (oRstCashBookPos["BookingAmount"].cValue - Currencies.gcCurrRound(oClientInfo, oRstCashBookPos["TaxAmount"].cValue)));
                }

                oSessionPos.oCostAccs.bAdd(oSessionPosCostAcc);
            }

            // Sonstige Werte
            oSessionPos.oMember.set_Prop("BookingText", oRstCashBookPos["BookingText"].sValue);
            // CashBookTransferUndo checks this source marker before reversing a booking and leaves
            // bookings with any other source alone.
            oSessionPos.oMember.set_Prop("SessionPosSource", (int)Main.wfEnumAccWorkLogFileTypes.wfAWOutputJournalCASH);

            // Buchung speichern
            bool bReturn;
            bReturn = oSessionPos.bSave(oClientInfo, true, true);

            if (!bReturn)
            {
                // On failure the position's state text is preferred over the collected errors.
                // Clearing the error list keeps this failure out of the next item's messages.
                string sMsg = oSessionPos.oMember.get_sProp("PosStateText");
                if (string.IsNullOrEmpty(sMsg)) sMsg = oClientInfo.oErrors.sErrText();
                oClientInfo.oErrors.bClear();

                DataMethods2.gbUpdateMemo(oClientInfo, "tdCashBookPos", "ErrorText", sMsg, "PosID=" + lCashBookPosID);
               
                // The session position is deleted by the PosID it holds after the failed save. The
                // cash book position stays untransferred with its error text, so a later run lists
                // it again.
                Main.SessionPos.bDelete(oClientInfo, oSessionPos.oMember.get_lProp("PosID"));

                // Zählung Fehlerbuchungen hochzählen
                lErrorCnt = ClientValues.glGetClientValue(oClientInfo, "CashBookTransfer_BookingErr");
                ClientValues.gbSetClientValue(oClientInfo, "CashBookTransfer_BookingErr", lErrorCnt + 1);
            }
            else
            {
                // Success links the cash book position to its booking, clears any earlier error
                // text and stores the number used in the document number. Because BookingPosID is
                // now nonzero, bGetItemList no longer lists the position.
                DataMethods2.glDBUpdate(oClientInfo, "tdCashBookPos", "BookingPosID=" + oSessionPos.oMember.get_lProp("PosID") +
                    ",ErrorText=NULL,PosNumber=" + sPos.gs2Sql(), "PosID=" + lCashBookPosID);

                lErrorCnt = ClientValues.glGetClientValue(oClientInfo, "CashBookTransfer_BookingOK");
                ClientValues.gbSetClientValue(oClientInfo, "CashBookTransfer_BookingOK", lErrorCnt + 1);
                // Bei positiv gebuchten Positionen den Doc-Link vom Kassenbuchposten zur Belegesammlungsposition übergeben

                string sSqlTable = "tdDocuments d INNER JOIN tdDocumentReferences dr ON d.DocumentID=dr.DocumentID AND dr.TypeID=61";
                FastRecordset oDocRstMain = DataMethods.gfrsGetFastRecordset(oClientInfo, "d.DocumentID", sSqlTable, "dr.ReferenceID=" + lCashBookPosID);
                while (!oDocRstMain.EOF)
                {
                    // Each document referenced with type 61 to the cash book position also gets a
                    // reference of type 45 to the new booking position.
                    Sys.Document.DocDocumentsT.gbAddDocumentRef(oClientInfo, oDocRstMain[0].lValue, oSessionPos.oMember.get_lProp("PosID"), 45);
                    oDocRstMain.MoveNext();
                }
            }

            // Returning true after a failed save keeps the batch going, and the failure shows only
            // in the counters.
            return true;
        }

        /// <summary>
        /// Builds the translated summary with the posted and failed counts and stores it under
        /// CashBookTransferInfo. The text is built the same way whether or not bCancel is set.
        /// </summary>
        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            int lBookingOK = ClientValues.glGetClientValue(oClientInfo, "CashBookTransfer_BookingOK");
            int lBookingErr = ClientValues.glGetClientValue(oClientInfo, "CashBookTransfer_BookingErr");

            // Bildschrimmmeldung vorbereiten
            string sTxt = Dictionary.gsTranslate(oClientInfo, "Das Kassenbuch wurde übergeben") + StringFunctions.vbCrLf() +
                Dictionary.gsTranslate(oClientInfo, "$1 Buchungen übertragen") + StringFunctions.vbCrLf() +
                Dictionary.gsTranslate(oClientInfo, "$2 Buchungen fehlerhaft");
            
            // The counts are inserted into the already translated texts, so each translation only
            // needs to keep $1 and $2.
            sTxt = StringFunctions.Replace(sTxt, "$1", lBookingOK);
            sTxt = StringFunctions.Replace(sTxt, "$2", lBookingErr);
                        
            ClientValues.gbSetClientValue(oClientInfo, "CashBookTransferInfo", sTxt);

            return true;
        }

        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        /// <summary>
        /// Records an item failure. It raises the run's error counter, which in continuous
        /// numbering mode makes bProcessItem skip all later positions. It then stores the collected
        /// error text on the position and clears the list so the next item starts without errors.
        /// </summary>
        private void mSetBookingErrClientValue(ClientInfo oClientInfo, int lPosID)
        {
            int lErrorCnt;

            // ErrorCount hochzählen
            lErrorCnt = ClientValues.glGetClientValue(oClientInfo, "CashBookTransfer_BookingErr");
            ClientValues.gbSetClientValue(oClientInfo, "CashBookTransfer_BookingErr", lErrorCnt + 1);

            // Fehlertext an der Position speichern
            DataMethods2.gbUpdateMemo(oClientInfo, "tdCashBookPos", "ErrorText", oClientInfo.oErrors.sErrText(), "PosID=" + lPosID);
            oClientInfo.oErrors.bClear();
        }
    }
}
