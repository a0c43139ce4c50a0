using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Accounting.Main;

namespace dorrador.BusinessTasks.Accounting.Tools
{
    /// <summary>
    /// Der Serverprozess, der für die Abgrenzungsbuchungen zuständig ist.
    /// Hier werden für jeden Hauptbuchungsposten Abgrenzungen berechnet und gebucht.
    /// </summary>
    class AdjustmentBookingProcess : IServerProcess
    {
        /// <summary>
        /// Diese Funktion wird bei Serverprozessen bereits vor dem Aufruf von ItemIterator.bOpen aufgerufen. (einmalige Ausführung)
        /// Durch das Ergebnis (True/False) der Funktion kann ein Idle-Prozess gestoppt werden. 
        /// </summary>
        /// <param name="oClientInfo">Clientinfo</param>
        /// <param name="sParams">Dialogparameter des Serverprozesses</param>
        /// <returns>EIN Bool-Wert</returns>
        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            // Fehlerhafte Basisdaten auslesen 
            int lBookingJournal = GeneralProperties.glGetGeneralProperty(oClientInfo, "AdjustmentBookingBookingJournal", 0, oClientInfo.oClientProperties.lDivisionNr
                , 0);
            if (lBookingJournal == 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bitte konfigurieren Sie das Buchungsjournal für die Abgrenzungsbuchungen."));
                return false;
            }
            // Prüfen, ob es Daten des Benutzers gibt, die abgegrenzt werden sollen
            QueryParams oParamsTempGen = new QueryParams();
            oParamsTempGen.AddParamString("UserName", oClientInfo.oClientProperties.sCurrentUser);
            // Only temp rows of the current user with ID2=-1 and this temp type are processed; the
            // same filter is used in bGetItemList and bProcessItem.
            string sFilter = "UserInitials=@UserName AND ID2=-1 AND TempType=" + "AdjustmentBookingCreate".gs2Sql();
            if (!DataMethods.gbDBExistsPQ(oClientInfo, "MainID", "tsTempGeneral", sFilter, oParamsTempGen, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Keine auszuführenden Buchungen gefunden."));
                return false;
            }
            // The period comes from the dialog parameters; 0, which is also what non-numeric text
            // gives here, stops the process.
            int lPeriod = DataTypeFunctions.glCInt(sParams);
            if (lPeriod == 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler bei der Übergabe der Periode."));
                return false;
            }
            // Jetzt die Hauptbuchungsvorgänge für alle Buchungen anlegen
            int lMainBatchID = AdjustmentBooking.glCreateBookingBatch(oClientInfo, lPeriod);
            // The batch ID is stored as a client value so that bOpenBatch can pass it on to each
            // item through oParams.
            ClientValues.gbSetClientValue(oClientInfo, "AdjustmentBookingProcessBatchID", lMainBatchID);
            return true;
        }
        /// <summary>
        /// Diese Funktion wird bei den Docproc-Serverprozessen aufgerufen. (einmalige Ausführung)
        /// Ausserdem bei Lists um die IDs für den Debug-Index zu erhalten.
        /// Wird auch bei Idle-Prozessen aufgerufen.
        /// Projekt und Useraccess wurden bereits in der Verarbeitungsroutine berücksichtigt, es sind deshalb schon die endgültigen Records vorhanden.
        /// </summary>
        /// <param name="oClientInfo">Clientinfo</param>
        /// <param name="sParams">Dialogparameter des Serverprozesses</param>
        /// <param name="sItemList">Rückgabe der IDs (Short-Format!) der eigentlichen Arbeitsdatensätze (falls Table zurückgegeben wird,
        /// können hier Dummys übergeben werden.</param>
        /// <returns>EIN Bool-Wert</returns>
        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {
            QueryParams oParamsTempGen = new QueryParams();
            oParamsTempGen.AddParamString("UserName", oClientInfo.oClientProperties.sCurrentUser);
            bool bFirstDone = false;
            FastString oItemList = new FastString();
            string sFilter = "UserInitials=@UserName AND ID2=-1 AND TempType=" + "AdjustmentBookingCreate".gs2Sql();
            FastRecordset oTempRecs = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "MainID", "tsTempGeneral", sFilter, oParamsTempGen
                , "", "MainID", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!oTempRecs.EOF)
            {
                if (bFirstDone)
                {
                    oItemList.bAppend(";");
                }
                else
                {
                    bFirstDone = true;
                }
                // The item list is a semicolon-separated list of MainIDs, and it is empty when
                // there are no rows.
                oItemList.bAppend(oTempRecs[0].lValue);
                oTempRecs.MoveNext();
            }
            // Rückgabe setzen
            sItemList = oItemList.sString;
            return true;
        }

        /// <summary>
        /// Diese Funktion wird bei den Docproc-Serverprozessen aufgerufen. 
        /// Hier können für die gesamte Sitzung globale Variablen gesetzt werden.
        /// </summary>
        /// <param name="oClientInfo">Clientinfo</param>
        /// <param name="sParams">Dialogparameter des Serverprozesses</param>
        /// <param name="oParams">Rückgabe-Parameter seitens des Serverprozesses</param>
        /// <returns>EIN Bool-Wert</returns>
        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            oParams.set_Prop("BatchID", ClientValues.glGetClientValue(oClientInfo, "AdjustmentBookingProcessBatchID", 0));
            oParams.set_Prop("BookingJournalID", GeneralProperties.glGetGeneralProperty(oClientInfo, "AdjustmentBookingBookingJournal", 0
                , oClientInfo.oClientProperties.lDivisionNr, 0));
            return true;
        }
        /// <summary>
        /// Diese Funktion wird bei den Docproc-Serverprozessen aufgerufen. Hier wird die eigentliche Aktion stattfinden
        /// Sie wird solange aufgerufen bis bOpen einen Fehler zurückgibt. Die Arbeitsdatensätze dazu stammen entweder 
        /// aus bGetItemList oder (Listen-DocProc) aus dem ItemIterator (dazu wird iitem.sGetCurrentItemID aufgerufen.
        /// </summary>
        /// <param name="oClientInfo">Clientinfo</param>
        /// <param name="sParams">Dialogparameter des Serverprozesses</param>
        /// <param name="oParams">Parameter seitens des Serverprozesses</param>
        /// <param name="sItemID">Die ID des aktuellen Datensatzes</param>
        /// <returns>EIN Bool-Wert</returns>
        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
        {
            // Abgrenzungs-Temp-Eintrag auslesen
            QueryParams oParamsTempGen = new QueryParams();
            oParamsTempGen.AddParamString("UserName", oClientInfo.oClientProperties.sCurrentUser);
            oParamsTempGen.AddParamInt("MainID", DataTypeFunctions.glCInt(sItemID));
            string sFilter = "UserInitials=@UserName AND MainID=@MainID AND ID2=-1 AND TempType=" + "AdjustmentBookingCreate".gs2Sql();
            Recordset oTempRecs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "ID1,ID3,ID4,Value1", "tsTempGeneral", sFilter, oParamsTempGen
                , "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            int lMainPosID;
            int lSplitID;
            int lImpersonalAccountID;
            if (!oTempRecs.EOF)
            {
                lMainPosID = oTempRecs["ID1"].lValue;
                lSplitID = oTempRecs["ID3"].lValue;
                lImpersonalAccountID = oTempRecs["ID4"].lValue;
            }
            else
            {
                string sErrorText = Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln der Daten für ID:") + " " + sItemID;
                oClientInfo.oErrors.bAdd(sErrorText);
                return false;
            }
            // Hauptpos-Daten laden
            SessionPos oPos = new SessionPos();
            SessionPosSplit oSplit = null;
            if (!oPos.bLoad(oClientInfo, lMainPosID, true))
            {
                string sErrorText = Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln der Buchungsdaten für Pos-ID:") + " " 
                    + lMainPosID.ToString();
                oClientInfo.oErrors.bAdd(sErrorText);
                return false;
            }
            // A split ID of 0 means the whole entry is deferred. Any other positive ID must exist
            // among the entry's splits.
            if (lSplitID > 0)
            {
                // Splitdaten laden
                oSplit = oPos.oSplits.oSplitID(lSplitID);
                if (oSplit == null)
                {
                    string sErrorText = Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln der Buchungs-Split-Daten für Pos-ID:") + " "
                        + lMainPosID.ToString() + " " + lSplitID.ToString();
                    oClientInfo.oErrors.bAdd(sErrorText);
                    return false;
                }
            }
            // Prüfen, ob das Abgrenzungskonto im Soll oder im Haben gebucht wurde
            bool bCreditAccount;
            // Without a split, the accrual account must appear as the credit account or as the
            // debit account of the entry, with account type 1; if it is neither, the item fails.
            if (lSplitID == 0)
            {
                // Es gibt keine Splits, prüfen, ob das Konto als Debit-Konto oder als Credit-Konto gebucht wurde
                if ((oPos.oMember.get_lProp("CreditAccountType", 0) == 1) && (oPos.oMember.get_lProp("CreditAccount", 0) == lImpersonalAccountID))
                {
                    // Das ist ein Credit-Konto
                    bCreditAccount = true;
                }
                else if ((oPos.oMember.get_lProp("DebitAccountType", 0) == 1) && (oPos.oMember.get_lProp("DebitAccount", 0) == lImpersonalAccountID))
                {
                    // Das ist ein Debit-Konto
                    bCreditAccount = false;
                }
                else
                {
                    string sErrorText = Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln des Buchungskontos für Pos-ID:") + " "
                    + lMainPosID.ToString();
                    oClientInfo.oErrors.bAdd(sErrorText);
                    return false;
                }
            }
            else
            {
                // Es gibt Splits bei der Hauptbuchung.
                if (oPos.oMember.get_lProp("CreditAccount", 0) == 0)
                {
                    // nicht 100%-Buchung im Credit => die Gegenbuchung im H ist immer Dimonbuchung
                    bCreditAccount = true;
                }
                else if (oPos.oMember.get_lProp("DebitAccount", 0) == 0)
                {
                    // nicht 100%-Buchung im Debit => die Gegenbuchung im S ist immer Dimonbuchung
                    bCreditAccount = false;
                }
                else
                {
                    string sErrorText = Dictionary.gsTranslate(oClientInfo, "Fehler beim Prüfen der Buchungskonten für Pos-ID:") + " "
                    + lMainPosID.ToString();
                    oClientInfo.oErrors.bAdd(sErrorText);
                    return false;
                }
            }
            // Die grundlegenden Daten für die Buchung ermitteln.
            int lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;
            int lPeriod = oPos.oMember.get_lProp("BookingPeriod", 0);
            int lBatchID = oParams.get_lProp("BatchID", 0);
            // Session-Beschreibung
            string sMainDesc = GeneralProperties.gsGetGeneralProperty(oClientInfo, "AdjustmentBookingSessionDesc", "", lDivisionNr, 0);
            if (sMainDesc.bIsNullOrEmpty()) sMainDesc = Dictionary.gsTranslate(oClientInfo, "Abgrenzungsbuchungen $1");
            sMainDesc = sMainDesc.Replace("$1", Period.gsGetPeriodCaption(oClientInfo, lPeriod));
            int lJournalID = oParams.get_lProp("BookingJournalID", 0);
            // Buchungsdatum anhand der Periode ermitteln
            DateTime dtBookingDate = Period.gdtPeriod2Date(oClientInfo, lPeriod, false);            
            bool bSessionFlag = false;
            // Neu anlegen.
            string sUserName = oClientInfo.oClientProperties.sCurrentUser;
            wfEnumProcessTypes enProcessType = wfEnumProcessTypes.wfProtNormal;
            // A setting of 1 switches the sessions to wfProtSuppress; any other value keeps
            // wfProtNormal.
            if (GeneralProperties.glGetGeneralProperty(oClientInfo, "AdjustmentBookingProcessType", 0,
                lDivisionNr, 0) == 1) enProcessType = wfEnumProcessTypes.wfProtSuppress;
            int lMainSessionID = SessionMethods.glCreateNewSession(oClientInfo, sMainDesc,
                (int)wfEnumDocumentSessionCategories.wfDSCAccounting, lDivisionNr, lJournalID, dtBookingDate, 
                lPeriod, sUserName, ref bSessionFlag, enProcessType, true);            
            if (lMainSessionID == 0)
            {
                string sErrorText = Dictionary.gsTranslate(oClientInfo, "Die Buchungssitzung für die Abgrenzung konnte nicht angelegt werden:") + " "
                    + lPeriod.ToString();
                oClientInfo.oErrors.bAdd(sErrorText);
                return false;
            }
            // Das Abgrenzungskonto ermitteln
            QueryParams oParamsEntity = new QueryParams("AccountID", lImpersonalAccountID);
            int lAdjustmentAccountID = DataMethods.glGetDBValuePQ(oClientInfo, "PeriodAdjustmentAccountID", "tdImpersonalAccounts",
                "AccountID=@AccountID", oParamsEntity, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (lAdjustmentAccountID == 0)
            {
                string sErrorText = Entities.gsGetEntityDesc(oClientInfo, "ImpersonalAccounts", lImpersonalAccountID,
                    (int)DescTypes.wfDTEntityLegacyNumber);
                sErrorText = Dictionary.gsTranslate(oClientInfo, "Das Abgrenzungskonto konnte nicht ermittelt werden:") + " " + sErrorText;
                oClientInfo.oErrors.bAdd(sErrorText);
                return false;
            }
            // Gegenkonto für Hauptbuchung
            int lMainAdjustmentAccountID;
            // The counter account is looked up by booking-account name for the division: PRAP for
            // the credit case and ARAP for the debit case.
            if (bCreditAccount)
            {
                lMainAdjustmentAccountID = DataMethods.glGetDBValue(oClientInfo, "ImpersonalAccountID", "tdBookingAccounts",
                "AccountName='PRAP' AND DivisionNr=" + lDivisionNr.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            else
            {
                lMainAdjustmentAccountID = DataMethods.glGetDBValue(oClientInfo, "ImpersonalAccountID", "tdBookingAccounts",
                "AccountName='ARAP' AND DivisionNr=" + lDivisionNr.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            if (lMainAdjustmentAccountID == 0)
            {
                string sErrorText = Dictionary.gsTranslate(oClientInfo, "Das Konto für die Abgrenzungsposten konnte nicht ermittelt werden");
                oClientInfo.oErrors.bAdd(sErrorText);
                return false;
            }
            // Transaktion anmelden, um zusammengehörige Buchungen nicht zu verlieren
            if (!oClientInfo.oDataConn.gbBeginTrans(oClientInfo))
            {
                string sErrorText = Dictionary.gsTranslate(oClientInfo, "Die Transaktion konnte nicht gestartet werden");
                oClientInfo.oErrors.bAdd(sErrorText);
                return false;
            }            
            // Abgrenzungsbetrag ermitteln
            decimal cAdjustmentAmount = oTempRecs["Value1"].cValue; 
            // Jetzt die Hauptbuchung vorbereiten
            SessionPos oMainPos = new SessionPos();
            oMainPos.bInit();
            // Rückgabe-Objekte erzeugen            
            oMainPos.bInitSessionValues(oClientInfo, lMainSessionID);
            // Sitzungsdaten holen und wegen Kostenrechnung auch setzen
            if (bCreditAccount)
            {
                // Buchungstextbausteine setzen (am Schema orientiert)
                int lBookingTemplateMain = GeneralProperties.glGetGeneralProperty(oClientInfo, "AdjustmentBookingTemplateCredit", 0, lDivisionNr, 0);
                if (lBookingTemplateMain == 0)
                {
                    // Vor bOpen muss eh bAccountingOK erfolgreich ausgeführt worden sein, also sind alle Account-Parameter gesetzt worden.
                    oMainPos.oMember.set_Prop("DebitAccount", lAdjustmentAccountID);
                    oMainPos.oMember.set_Prop("CreditAccount", lMainAdjustmentAccountID);
                    // Keine Schablone definiert, über die Konten ermitteln
                    if (!oMainPos.bInitTemplateValuesFromAccounts(oClientInfo))
                    {
                        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                        string sErrorText = Entities.gsGetEntityDesc(oClientInfo, "ImpersonalAccounts", lImpersonalAccountID, (int)DescTypes.wfDTEntityLegacyNumber);
                        sErrorText = Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln der Buchungsschablone:") + " " + sErrorText;
                        oClientInfo.oErrors.bAdd(sErrorText);
                        return false;
                    }
                }
                else
                {
                    // Die Buchungsschablone anhand der angegebenen Schablone ermitteln.
                    if (!oMainPos.bInitTemplateValues(oClientInfo, lBookingTemplateMain))
                    {
                        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                        string sErrorText = Entities.gsGetEntityDesc(oClientInfo, "ImpersonalAccounts", lImpersonalAccountID, (int)DescTypes.wfDTEntityLegacyNumber);
                        sErrorText = Dictionary.gsTranslate(oClientInfo, "Fehler beim Setzen der Buchungsschablone:") + " " + sErrorText;
                        oClientInfo.oErrors.bAdd(sErrorText);
                        return false;
                    }
                }
                // Nachdem die Schablone gesetzt wurde, sind die Konten ggf. falsch gesetzt.
                oMainPos.oMember.set_Prop("DebitAccount", lAdjustmentAccountID);
                oMainPos.oMember.set_Prop("CreditAccount", lMainAdjustmentAccountID);
            }
            else
            {
                // Buchungstextbausteine setzen (am Schema orientiert)
                int lBookingTemplateMain = GeneralProperties.glGetGeneralProperty(oClientInfo, "AdjustmentBookingTemplateDebit", 0, lDivisionNr, 0);
                if (lBookingTemplateMain == 0)
                {
                    // Vor bOpen muss eh bAccountingOK erfolgreich ausgeführt worden sein, also sind alle Account-Parameter gesetzt worden.
                    oMainPos.oMember.set_Prop("DebitAccount", lMainAdjustmentAccountID);
                    oMainPos.oMember.set_Prop("CreditAccount", lAdjustmentAccountID);
                    // Keine Schablone definiert, über die Konten ermitteln
                    if (!oMainPos.bInitTemplateValuesFromAccounts(oClientInfo))
                    {
                        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                        string sErrorText = Entities.gsGetEntityDesc(oClientInfo, "ImpersonalAccounts", lImpersonalAccountID, (int)DescTypes.wfDTEntityLegacyNumber);
                        sErrorText = Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln der Buchungsschablone:") + " " + sErrorText;
                        oClientInfo.oErrors.bAdd(sErrorText);
                        return false;
                    }
                }
                else
                {
                    // Die Buchungsschablone anhand der angegebenen Schablone ermitteln.
                    if (!oMainPos.bInitTemplateValues(oClientInfo, lBookingTemplateMain))
                    {
                        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                        string sErrorText = Entities.gsGetEntityDesc(oClientInfo, "ImpersonalAccounts", lImpersonalAccountID, (int)DescTypes.wfDTEntityLegacyNumber);
                        sErrorText = Dictionary.gsTranslate(oClientInfo, "Fehler beim Setzen der Buchungsschablone:") + " " + sErrorText;
                        oClientInfo.oErrors.bAdd(sErrorText);
                        return false;
                    }
                }
                // Nachdem die Schablone gesetzt wurde, sind die Konten ggf. falsch gesetzt.
                oMainPos.oMember.set_Prop("DebitAccount", lMainAdjustmentAccountID);
                oMainPos.oMember.set_Prop("CreditAccount", lAdjustmentAccountID);
            }                       
            // Hauptbuchung festlegen
            oMainPos.oMember.set_Prop("BookingAmount", cAdjustmentAmount);
            string sMainDocNumber = GeneralProperties.gsGetGeneralProperty(oClientInfo, "AdjustmentBookingDocumentNumber", "", lDivisionNr, 0);
            // Without a configured pattern, the document number is "Abgr " followed by the index.
            // A configured pattern may use $2 for the original entry's document number and $1 for
            // the index.
            if (sMainDocNumber.bIsNullOrEmpty())
            {
                sMainDocNumber = "Abgr $1";
            }
            else
            {
                sMainDocNumber = StringFunctions.Replace(sMainDocNumber, "$2",
                    DataMethods.gsGetDBValue(oClientInfo, "DocumentNumber", "tdBookingSessionPos", "PosID=" + lMainPosID.ToString(),
                    "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData), true);
            }
            // The index is the table's current maximum record ID plus one, read but not reserved
            // here. Sub-bookings reuse it as "index.n", with n counting from 1.
            int lMainIndex = DataMethods.glGetDBValue(oClientInfo, "MaxRecordID", "tsRecordIDs", "TableName='tdAdjustmentBookingMainPos'",
                0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) + 1;
            oMainPos.oMember.set_Prop("DocumentNumber", StringFunctions.Replace(sMainDocNumber, "$1", lMainIndex, true));
            string sMainText = GeneralProperties.gsGetGeneralProperty(oClientInfo, "AdjustmentBookingTextMain", "", lDivisionNr, 0);
            if (sMainText.bIsNullOrEmpty()) sMainText = "Abgrenzung $1";
            sMainText = StringFunctions.Replace(sMainText, "$1", oPos.oMember.get_sProp("DocumentNumber", ""), true);
            sMainText = StringFunctions.Replace(sMainText, "$2", lPeriod, true);
            oMainPos.oMember.set_Prop("BookingText", sMainText);
            // Split-Beträge initialisieren
            bool bDebitCostAccExists = oMainPos.bDebitCost(oClientInfo);
            bool bCreditCostAccExists = oMainPos.bCreditCost(oClientInfo);            
            // Kostenrechnungsdatensätze anlegen.
            // Gibt es einen Split, werden dessen Kostenkontendaten verwendet,
            // ansonsten die Kostenrechnungssätze der Hauptbuchung bzw. die Standardwerte.
            int lNewMainPosID = oMainPos.oMember.get_lProp("PosID", 0);
            string sCurrUnit = oMainPos.oMember.get_sProp("CurrUnit", "");
            // Without a split, the main booking copies the original entry's cost records, taking
            // the debit internal amount or the credit one when the debit is 0. It falls back to
            // the default cost record when there are none. With a split, only that split's cost
            // centre, cost objective and project are used.
            if (oSplit == null)
            {   
                if (oPos.oCostAccs.lCount() > 0)
                {
                    foreach (SessionPosCostAcc oCostAcc in oPos.oCostAccs)
                    {
                        decimal cAmount = oCostAcc.oMember.get_cProp("DebitAmountInternal", 0);
                        if (cAmount == 0) cAmount = oCostAcc.oMember.get_cProp("CreditAmountInternal", 0);
                        SessionPosCostAcc oMainCostAcc = new SessionPosCostAcc();
                        oMainCostAcc.oMember.set_Prop("SessionPosID", lNewMainPosID);
                        oMainCostAcc.oMember.set_Prop("CurrUnit", sCurrUnit);
                        oMainCostAcc.oMember.set_Prop("CostCenter", oCostAcc.oMember.get_lProp("CostCenter", 0));
                        oMainCostAcc.oMember.set_Prop("CostObjective", oCostAcc.oMember.get_lProp("CostObjective", 0));
                        oMainCostAcc.oMember.set_Prop("ProjectID", oCostAcc.oMember.get_lProp("ProjectID", 0));
                        if (bDebitCostAccExists)
                        {
                            oMainCostAcc.oMember.set_Prop("DebitAmount", cAmount);
                            oMainCostAcc.oMember.set_Prop("DebitAmountInternal", cAmount);
                        }
                        if (bCreditCostAccExists)
                        {
                            oMainCostAcc.oMember.set_Prop("CreditAmount", cAmount);
                            oMainCostAcc.oMember.set_Prop("CreditAmountInternal", cAmount);
                        }
                        // Einfügen
                        oMainPos.oCostAccs.bAdd(oMainCostAcc, -1);
                    }
                }
                else
                {
                    oMainPos.bAddDefaultCostAcc(oClientInfo);
                }                
            }
            else
            {
                // Es gab einen Split => das reicht 1:1
                int lMainCostCenterID = oSplit.oMember.get_lProp("CostCenter", 0);
                int lMainCostObjective = oSplit.oMember.get_lProp("CostObjective", 0);
                int lMainProjectID = oSplit.oMember.get_lProp("ProjectID", 0); 
                oMainPos.bAddCostAcc(oClientInfo, lMainCostCenterID, lMainCostObjective, lMainProjectID);
            }
            // Jetzt wird der Beleg gespeichert
            if (!oMainPos.bSave(oClientInfo, true, true))
            {
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                string sErrorText = Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der Hauptbuchung");
                oClientInfo.oErrors.bAdd(sErrorText);
                return false;
            }

            // Buchungstabelle ID auslesen und für die Untersätze abspeichern
            int lMainPos = oMainPos.oMember.get_lProp("PosID", 0); 
            // Log-Eintrag für die Hauptbuchung anlegen
            int lLogMainPos = AdjustmentBooking.glCreateBookingLogMain(oClientInfo, lBatchID, lMainPosID, lSplitID, lImpersonalAccountID, lPeriod, cAdjustmentAmount, lMainPos);            

            // Jetzt die Periodeninformationen für die Abgrenzung ermitteln
            List<int> lPeriodes = new List<int>();
            int lPeriodFrom = oPos.oMember.get_lProp("PeriodAdjustmentFrom", 0);
            int lPeriodTo = oPos.oMember.get_lProp("PeriodAdjustmentTo", 0);
            int lPeriodCursor = lPeriodFrom;
            // The period list is built by stepping one month at a time from PeriodAdjustmentFrom
            // up to PeriodAdjustmentTo, with at most 199 entries. The start period is always
            // added, so the list holds at least one entry even when From is already at or past To.
            for (int i = 1; i < 200; i++)
            {
                lPeriodes.Add(lPeriodCursor);
                // The comparison is on the period numbers themselves, so it assumes later periods
                // carry larger numbers.
                if (lPeriodCursor >= lPeriodTo) break;
                // Den nächsten Monat im Cursor berechnen
                // Erst den ersten Tag im alten Monat ermitteln
                DateTime dtCursor = Period.gdtPeriod2Date(oClientInfo, lPeriodCursor, true);
                // Jetzt den Monat erhöhen
                int lPeriodTemp = Period.glDate2Period(oClientInfo, dtCursor.AddMonths(1));
                // If adding a month maps back to the same period, the following period does not
                // exist yet; the loop would otherwise never advance, so the whole item is rolled
                // back.
                if (lPeriodTemp == lPeriodCursor)
                {
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                    string sErrorText = Dictionary.gsTranslate(oClientInfo, "Es sind noch nicht alle Perioden für die Abgrenzungen angelegt.");
                    oClientInfo.oErrors.bAdd(sErrorText);
                    return false;
                }
                lPeriodCursor = lPeriodTemp;
            }
            // Die Periodendaten haben wir, jetzt die Dimonbuchungen zu den einzelnen Perioden vornehmen            
            if (lPeriodes.Count < 1)
            {
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                string sErrorText = Dictionary.gsTranslate(oClientInfo, "Es konnten keine Abgrenzungsperioden ermittelt werden.");
                oClientInfo.oErrors.bAdd(sErrorText);
                return false;
            }
            int lCount = lPeriodes.Count;
            // The amount is split evenly over the periods and rounded per period; the last period
            // takes the remainder so the sub-bookings add up exactly to the main amount. Example:
            // 100.00 over 3 periods gives 33.33, 33.33 and 33.34.
            decimal cRest = Currencies.gcCurrRound(oClientInfo, cAdjustmentAmount / lCount, "");
            decimal cCestossen = 0;
            for (int i = 0; i < lCount; i++)
            {
                // On the last pass cRest is replaced by the amount not yet booked, which absorbs
                // any rounding difference from the earlier passes.
                if (i == (lCount - 1))
                {
                    // letzter Durchlauf einfach den Rest buchen, falls Rundungsdifferenzen aufgetreten sind.
                    cRest = cAdjustmentAmount - cCestossen;                
                }
                lPeriodCursor = lPeriodes[i];
                // Jetzt die Buchungssitzung anlegen
                // Session-Beschreibung
                dtBookingDate = Period.gdtPeriod2Date(oClientInfo, lPeriodCursor, false);
                sMainDesc = GeneralProperties.gsGetGeneralProperty(oClientInfo, "AdjustmentBookingSessionDesc", "", lDivisionNr, 0);
                if (sMainDesc.bIsNullOrEmpty()) sMainDesc = Dictionary.gsTranslate(oClientInfo, "Abgrenzungsbuchungen $1");
                sMainDesc = sMainDesc.Replace("$1", Period.gsGetPeriodCaption(oClientInfo, lPeriodCursor));
                // Neu anlegen.                
                lMainSessionID = SessionMethods.glCreateNewSession(oClientInfo, sMainDesc, (int)wfEnumDocumentSessionCategories.wfDSCAccounting,
                    lDivisionNr, lJournalID, dtBookingDate, lPeriodCursor, sUserName, ref bSessionFlag, enProcessType, true);
                if (lMainSessionID == 0)
                {
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                    // The message carries the main booking's period, not the target period that
                    // failed.
                    string sErrorText = Dictionary.gsTranslate(oClientInfo, "Die Buchungssitzung für die Abgrenzung konnte nicht angelegt werden:") + " "
                        + lPeriod.ToString();
                    oClientInfo.oErrors.bAdd(sErrorText);
                    return false;
                }
                // Jetzt das Dimon-Objekt anhegen
                SessionPos oSubPos = new SessionPos();
                oSubPos.bInit();
                // Rückgabe-Objekte erzeugen                            
                oSubPos.bInitSessionValues(oClientInfo, lMainSessionID);
                // Daten zum Hauptbuchungssatz setzen
                oSubPos.oMember.set_Prop("MainSessionPosID", lMainPos);
                // Sitzungsdaten holen und wegen Kostenrechnung auch setzen
                if (bCreditAccount)
                {
                    // Buchungstextbausteine setzen (am Schema orientiert)
                    int lBookingTemplateSub = GeneralProperties.glGetGeneralProperty(oClientInfo, "AdjustmentBookingTemplateCreditSub", 0, lDivisionNr, 0);
                    if (lBookingTemplateSub == 0)
                    {
                        // Vor bOpen muss eh bAccountingOK erfolgreich ausgeführt worden sein, also sind alle Account-Parameter gesetzt worden.
                        oSubPos.oMember.set_Prop("DebitAccount", lMainAdjustmentAccountID);
                        oSubPos.oMember.set_Prop("CreditAccount", lAdjustmentAccountID);
                        // Keine Schablone definiert, über die Konten ermitteln
                        if (!oSubPos.bInitTemplateValuesFromAccounts(oClientInfo))
                        {
                            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                            string sErrorText = Entities.gsGetEntityDesc(oClientInfo, "ImpersonalAccounts", lImpersonalAccountID, (int)DescTypes.wfDTEntityLegacyNumber);
                            sErrorText = Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln der Buchungsschablone:") + " " + sErrorText;
                            oClientInfo.oErrors.bAdd(sErrorText);
                            return false;
                        }
                    }
                    else
                    {
                        // Die Buchungsschablone anhand der angegebenen Schablone ermitteln.
                        if (!oSubPos.bInitTemplateValues(oClientInfo, lBookingTemplateSub))
                        {
                            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                            string sErrorText = Entities.gsGetEntityDesc(oClientInfo, "ImpersonalAccounts", lImpersonalAccountID, (int)DescTypes.wfDTEntityLegacyNumber);
                            sErrorText = Dictionary.gsTranslate(oClientInfo, "Fehler beim Setzen der Buchungsschablone:") + " " + sErrorText;
                            oClientInfo.oErrors.bAdd(sErrorText);
                            return false;
                        }
                    }
                    // Nachdem die Schablone gesetzt wurde, sind die Konten ggf. falsch gesetzt.
                    oSubPos.oMember.set_Prop("DebitAccount", lMainAdjustmentAccountID);
                    oSubPos.oMember.set_Prop("CreditAccount", lAdjustmentAccountID);                        
                }
                else
                {
                    // Buchungstextbausteine setzen (am Schema orientiert)
                    int lBookingTemplateSub = GeneralProperties.glGetGeneralProperty(oClientInfo, "AdjustmentBookingTemplateDebitSub", 0, lDivisionNr, 0);
                    if (lBookingTemplateSub == 0)
                    {
                        // Vor bOpen muss eh bAccountingOK erfolgreich ausgeführt worden sein, also sind alle Account-Parameter gesetzt worden.
                        oSubPos.oMember.set_Prop("DebitAccount", lAdjustmentAccountID);
                        oSubPos.oMember.set_Prop("CreditAccount", lMainAdjustmentAccountID);
                        // Keine Schablone definiert, über die Konten ermitteln
                        if (!oSubPos.bInitTemplateValuesFromAccounts(oClientInfo))
                        {
                            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                            string sErrorText = Entities.gsGetEntityDesc(oClientInfo, "ImpersonalAccounts", lImpersonalAccountID, (int)DescTypes.wfDTEntityLegacyNumber);
                            sErrorText = Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln der Buchungsschablone:") + " " + sErrorText;
                            oClientInfo.oErrors.bAdd(sErrorText);
                            return false;
                        }
                    }
                    else
                    {
                        // Die Buchungsschablone anhand der angegebenen Schablone ermitteln.
                        if (!oSubPos.bInitTemplateValues(oClientInfo, lBookingTemplateSub))
                        {
                            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                            string sErrorText = Entities.gsGetEntityDesc(oClientInfo, "ImpersonalAccounts", lImpersonalAccountID, (int)DescTypes.wfDTEntityLegacyNumber);
                            sErrorText = Dictionary.gsTranslate(oClientInfo, "Fehler beim Setzen der Buchungsschablone:") + " " + sErrorText;
                            oClientInfo.oErrors.bAdd(sErrorText);
                            return false;
                        }
                    }
                    // Nachdem die Schablone gesetzt wurde, sind die Konten ggf. falsch gesetzt.
                    oSubPos.oMember.set_Prop("DebitAccount", lAdjustmentAccountID);
                    oSubPos.oMember.set_Prop("CreditAccount", lMainAdjustmentAccountID);
                }
                // Nebenbuchung festlegen                
                oSubPos.oMember.set_Prop("BookingAmount", cRest);
                string sSubDocNumber = sMainDocNumber;
                sSubDocNumber = StringFunctions.Replace(sSubDocNumber, "$1", lMainIndex.ToString() + "." + (i + 1).ToString(), true);
                oSubPos.oMember.set_Prop("DocumentNumber", sSubDocNumber);
                sMainText = GeneralProperties.gsGetGeneralProperty(oClientInfo, "AdjustmentBookingTextSub", "", lDivisionNr, 0);
                if (sMainText.bIsNullOrEmpty()) sMainText = "Abgrenzung $1 $2";
                sMainText = StringFunctions.Replace(sMainText, "$1", oPos.oMember.get_sProp("DocumentNumber", ""), true);
                sMainText = StringFunctions.Replace(sMainText, "$2", lPeriodCursor, true);
                oSubPos.oMember.set_Prop("BookingText", sMainText);
                // Jetzt die Kostenrechnungs-Datensätze zum Dimon kopieren
                int lCostAccCount = oMainPos.oCostAccs.lCount();
                if (lCostAccCount > 0)
                {
                    // The sub-booking is recalculated before its cost records are built, because
                    // the last record is derived from the sub-booking's totals.
                    oSubPos.bRecalc(oClientInfo);
                    // Wir gehen davon aus, dass die Kostenrechnungssätze unabhängig voneinander sind.
                    // Wir verteilen also von den Beträgen der Hauptbuchung her
                    string sCurrUnitInternal = Currencies.gsCurrUnitInternal(oClientInfo, lPeriodCursor);
                    // This counts the records already handled, starting at 1, so that the last
                    // record in the list is the one that takes the remainder.
                    int lCostAccCosted = 1;
                    foreach (SessionPosCostAcc oCostAcc in oMainPos.oCostAccs)
                    {
                        SessionPosCostAcc oSubCostAcc = new SessionPosCostAcc();
                        // Every cost record except the last gets its amounts divided by the period
                        // count and rounded. The last record is set up by bInitCreation against
                        // the sub-booking, so it takes whatever the earlier records left over.
                        if (lCostAccCosted == lCostAccCount)
                        {
                            // letzte Buchung, einfach nur die restlichen Beträge setzen                            
                            oSubCostAcc.bInitCreation(oClientInfo, oSubPos);                            
                        }
                        else
                        {
                            lCostAccCosted++;
                            // Normale Buchung (Zwischenbuchung)
                            oSubCostAcc.oMember.set_Prop("CurrUnit", sCurrUnit);                            
                            // Debit amounts of the main booking's cost records become credit
                            // amounts here, and credit amounts become debit amounts, because the
                            // sub-booking posts the accounts the other way round.
                            oSubCostAcc.oMember.set_Prop("CreditAmount", Currencies.gcCurrRound(oClientInfo, oCostAcc.oMember.get_cProp("DebitAmount", 0) 
                                / lCount, sCurrUnit));
                            oSubCostAcc.oMember.set_Prop("CreditAmountInternal", Currencies.gcCurrRound(oClientInfo, oCostAcc.oMember.get_cProp("DebitAmountInternal",
                                0) / lCount, sCurrUnitInternal));
                            // Wegen Credit/Debit-Vertauschung wird so aus dem Credit-Split ein Debit-Split                        
                            oSubCostAcc.oMember.set_Prop("DebitAmount", Currencies.gcCurrRound(oClientInfo, oCostAcc.oMember.get_cProp("CreditAmount", 0) 
                                / lCount, sCurrUnit));
                            oSubCostAcc.oMember.set_Prop("DebitAmountInternal", Currencies.gcCurrRound(oClientInfo, oCostAcc.oMember.get_cProp("CreditAmountInternal", 
                                0) / lCount, sCurrUnitInternal));
                        }
                        oSubCostAcc.oMember.set_Prop("CostCenter", oCostAcc.oMember.get_lProp("CostCenter", 0));
                        oSubCostAcc.oMember.set_Prop("CostObjective", oCostAcc.oMember.get_lProp("CostObjective", 0));
                        oSubCostAcc.oMember.set_Prop("ProjectID", oCostAcc.oMember.get_lProp("ProjectID", 0));
                        oSubPos.oCostAccs.bAdd(oSubCostAcc, -1);                         
                    }
                }
                // Gegencheck 
                cCestossen += cRest;
                // Nebenbuchung speichern
                if (!oSubPos.bSave(oClientInfo, true, true))
                {
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                    string sErrorText = Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der Nebenbuchung");
                    oClientInfo.oErrors.bAdd(sErrorText);
                    return false;                    
                }
                AdjustmentBooking.glCreateBookingLogSub(oClientInfo, lBatchID, lLogMainPos, lPeriodCursor, cRest ,
                    oSubPos.oMember.get_lProp("PosID", 0));                
            }                       
            oClientInfo.oDataConn.gbCommitTrans(oClientInfo);            
            return true;
        }

        /// <summary>
        /// Diese Funktion wird bei den Serverprozessen vor dem Schließen der gesamten Prozessverarbeitung ein einziges
        /// mal aufgerufen.
        /// </summary>
        /// <param name="oClientInfo">Clientinfo</param>
        /// <param name="sParams">Dialogparameter des Serverprozesses</param>
        /// <param name="bCancel">True, wenn wegen Fehlern abgebrochen wird</param>
        /// <returns>EIN Bool-Wert</returns>
        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            return true;
        }
        /// <summary>
        /// Diese Funktion wird bei den Docproc-Serverprozessen zum Schluss aufgerufen. 
        /// Hier sollten alle irgendwie gearteten Markierungen und Offsets zurückgesetzt
        /// werden.
        /// </summary>
        /// <param name="oClientInfo">Clientinfo</param>
        /// <param name="sParams">Dialogparameter des Serverprozesses</param>
        /// <param name="oParams">Parameter seitens des Serverprozesses</param>
        /// <returns>EIN Bool-Wert</returns>
        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }
    }
}
