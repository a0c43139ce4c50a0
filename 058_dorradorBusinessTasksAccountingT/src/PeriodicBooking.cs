/*
 * Turns recurring-booking templates stored in tdPeriodicBookingPos into booking session positions
 * for one booking period. bProcess selects the current division's active templates whose start and
 * end period cover the booking period, optionally only one booking group, and passes each PosID to
 * bProcessPos, which can also be called on its own. bProcessPos skips templates already journaled
 * for the period or not due under their interval. It creates a booking session only when the
 * params hold no session ID and writes that ID back into the shared PeriodicBookingParams, so
 * later positions in the same run join that session. It then copies the template into a
 * SessionPos, saves it and records the link in tdPeriodicBookingJournal.
 */
using System; //Int32, Decimal, String...
using System.Collections.Generic;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools; //StringFunctions
using dorrador.BusinessTasks.Accounting.Main;
using static dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Accounting.Tools {

	/// <summary>
	/// Has only static methods; all run state travels in the PeriodicBookingParams passed along.
	/// </summary>
	public class PeriodicBooking {

		/// <summary>
		/// Keeps processing the remaining templates after one fails, so errors pile up in
		/// oClientInfo.oErrors, and returns false if the date check or any single template failed.
		/// </summary>
		public static bool bProcess(ClientInfo oClientInfo, PeriodicBookingParams oParams) {

			Recordset rs = null;
			String sCriteria;
			Boolean bOk = true;

			// The booking date must fall in exactly the requested period, or nothing is processed
			// at all.
			if (!Period.glDate2Period(oClientInfo, oParams.dtBookingDate).Equals(oParams.lBookingPeriod)) {
				//Das Buchungsdatum liegt außerhalb der angegebenen Periode;
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Das Buchungsdatum liegt außerhalb der angegebenen Periode"));
				return false;
			}

			//Positionen laden die verarbeitet werden sollen
			sCriteria = "DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString();
			sCriteria = DataTools.gsClauseAnd(sCriteria, "InActive=0");
			// Periods are compared as plain integers here and in bProcessPos, so the period
			// numbering has to sort in time order.
			sCriteria = DataTools.gsClauseAnd(sCriteria, "StartPeriod<=" + oParams.lBookingPeriod.ToString());
			// A NULL or zero EndPeriod means the entry runs open-ended, as in the check per entry.
			sCriteria = DataTools.gsClauseAnd(sCriteria, "(EndPeriod IS NULL OR EndPeriod=0 OR EndPeriod>=" + oParams.lBookingPeriod.ToString() + ")");
			// With no group given, templates of every group are selected.
			if (oParams.sBookingGroup.bIsNotNullOrEmpty())
				sCriteria = DataTools.gsClauseAnd(sCriteria, "PeriodicBookingGroup=" + DataTools.gsStr2Sql(oParams.sBookingGroup));
			// Only PosID is read, because bProcessPos reloads each template itself.
			rs = DataMethods.grsGetDBRecordset(oClientInfo, "PosID", "tdPeriodicBookingPos", sCriteria, "", "", wfEnumDataSources.wfDataSourceData);
			while (!rs.EOF) {
				//Position prüfen und falls erforderlich verarbeiten
				if (!bProcessPos(oClientInfo, rs[0].lValue, oParams)) bOk = false;
				rs.MoveNext();
			}

			return bOk;

		}

		/// <summary>
		/// Returns true both when a booking was written and when the template is skipped (already
		/// booked, not started, ended or not due), and returns false on errors. Callers tell the
		/// two true cases apart by oParams.lLastSessionPosID, which is nonzero only when a session
		/// position was written.
		/// </summary>
		public static bool bProcessPos(ClientInfo oClientInfo, Int32 lPosID, PeriodicBookingParams oParams) {

			// Cleared first so a skipped or failed template never reports the ID left over from an
			// earlier call with the same params.
			oParams.lLastSessionPosID = 0;

			// Repeated here because this public method can be called without going through
			// bProcess.
			if (!Period.glDate2Period(oClientInfo, oParams.dtBookingDate).Equals(oParams.lBookingPeriod)) {
				//Das Buchungsdatum liegt außerhalb der angegebenen Periode;
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Das Buchungsdatum liegt außerhalb der angegebenen Periode"));
				return false;
			}

			String sCriteria = "PosID=" + lPosID.ToString() + " AND Period=" + oParams.lBookingPeriod.ToString();
			// A journal row for this template and period means the booking already exists, so a
			// rerun of the same period does not book it twice.
			if (DataMethods.gbDBExists(oClientInfo, "PosID", "tdPeriodicBookingJournal", sCriteria, wfEnumDataSources.wfDataSourceData)) return true;

			//Blueprint Position laden
			Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "StartPeriod,EndPeriod,IntervalType", "tdPeriodicBookingPos", "PosID=" + lPosID.ToString(), "", "", wfEnumDataSources.wfDataSourceData);
			if (rs.EOF) {
				//Fehler beim Lesen der Position
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Position."));
				return false;
			}
			Int32 lStartPeriod = rs["StartPeriod"].lValue;
			Int32 lEndPeriod = rs["EndPeriod"].lValue;
			Int32 lMakeType = rs["IntervalType"].lValue;

			//Auswahlkriterien prüfen
			if (lStartPeriod > oParams.lBookingPeriod) return true;
			// An EndPeriod of 0 counts as open-ended.
			if (lEndPeriod != 0 && lEndPeriod < oParams.lBookingPeriod) return true;
			// The last three digits of a period serve as its month part, and intervals count from
			// the template's start month. Example for quarterly: start month 1 and booking month 4
			// give 1%3=1 and 4%3=1, so it books; booking month 5 gives 2 and is skipped.
			Int32 lMonth1 = lStartPeriod % 1000;
			Int32 lMonth2 = oParams.lBookingPeriod % 1000;
			Boolean bOkMake = false;
			//0=Jeden Monat,1=Zweimonatlich,2=Vierteljährlich,3=Halbjährlich,4=Jährlich
			switch (lMakeType) {
				case 0:
					bOkMake = true; //Jeden Monat
					break;
				case 1:
					bOkMake = (lMonth1 % 2).Equals(lMonth2 % 2); //Zweimonatlich
					break;
				case 2:
					bOkMake = (lMonth1 % 3).Equals(lMonth2 % 3); //Vierteljährlich
					break;
				case 3:
					bOkMake = (lMonth1 % 6).Equals(lMonth2 % 6); //Halbjährlich
					break;
				case 4:
					// Yearly books only in the month that matches the start month.
					bOkMake = lMonth1.Equals(lMonth2); //Jährlich
					break;
			}
			if (!bOkMake) return true;

			//Buchungsstapel erzeugen wenn kein Parameter angegeben
			Int32 lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;
			// A session given by the caller is reused. With 0, a session is created here and
			// stored in oParams, so the next templates of the run land in it too.
			if (oParams.lSessionID.Equals(0)) {
				//Journal der Sessionpositionen ermitteln
				Int32 lBookingJournalID = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='BookingJournalIDPeriodicBooking' AND DivisionNr=" + lDivisionNr.ToString(), 0, wfEnumDataSources.wfDataSourceData);
				// A missing setting yields the default 0 and stops the template with an error.
				if (lBookingJournalID == 0) {
					//Das Buchungsjournal für die Wiederkehrenden Buchungen ist nicht konfiguriert
					oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Das Buchungsjournal für die Wiederkehrenden Buchungen ist nicht konfiguriert."));
					return false;
				}
				//Buchungsstapel
				Boolean bCanceled = false;
				oParams.lSessionID = SessionMethods.glCreateNewSession(oClientInfo, Dictionary.gsTranslate(oClientInfo, "Wiederkehrende Buchungen"), SessionRelType.opPeriodicBooking,
					lDivisionNr, lBookingJournalID, oParams.dtBookingDate, oParams.lBookingPeriod,"", ref bCanceled);
				// A session ID of 0 means the session could not be created.
				if (oParams.lSessionID == 0) return false;
				// Stamps the caller's ProcessType onto the new session row.
				DataMethods2.glDBUpdate(oClientInfo, "tdBookingSessions", "ProcessType=" + oParams.lProcessType.ToString(), "SessionID=" + oParams.lSessionID.ToString());
			}

			SessionPos oPos = new SessionPos();
			PeriodicBookingPos oPPos = new PeriodicBookingPos();
			// Loads the template with its splits and cost-account rows, which are copied further
			// down.
			if (!oPPos.bLoad(oClientInfo, lPosID, true)) {
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der Position."));
				return false;
			}
			//Nächsten Index ermitteln
			Int32 lPosIndex = DataMethods.glGetDBValue(oClientInfo, "MAX(PosIndex)", "tdPeriodicBookingJournal", "PosID=" + lPosID.ToString(), 0, wfEnumDataSources.wfDataSourceData);
			lPosIndex++;

			//default Werte der Session Pos laden
			oPos.bInitSessionValues(oClientInfo, oParams.lSessionID);
			//Werte übernehmen
			oPos.oMember.set_Prop("SessionID", oParams.lSessionID);
			oPos.oMember.set_Prop("DivisionNr", lDivisionNr);
			// Right keeps the last 50 characters, so a long number loses its start but keeps the
			// distinct '.index' suffix. Example: template number ABC with index 3 gives ABC.3.
			oPos.oMember.set_Prop("DocumentNumber", StringFunctions.Right(oPPos.oMember.get_sProp("DocumentNumber","") + "." + lPosIndex.ToString(), 50));
			oPos.oMember.set_Prop("DocumentDate", oParams.dtBookingDate);
			oPos.oMember.set_Prop("BookingDate", oParams.dtBookingDate);
			oPos.oMember.set_Prop("BookingPeriod", oParams.lBookingPeriod);
			oPos.oMember.set_Prop("UserName", oClientInfo.oClientProperties.sCurrentUser);
			oPos.oMember.set_Prop("TemplateID", oPPos.oMember.get_lProp("TemplateID", 0));
			// Template defaults are applied before the account, amount and tax fields that follow,
			// so the recurring template's own values win.
			oPos.bInitTemplateValues(oClientInfo, oPPos.oMember.get_lProp("TemplateID", 0));
			oPos.oMember.set_Prop("DebitAccountType", oPPos.oMember.get_lProp("DebitAccountType", 0));
			oPos.oMember.set_Prop("DebitAccount", oPPos.oMember.get_lProp("DebitAccount",0));
			oPos.oMember.set_Prop("CreditAccountType", oPPos.oMember.get_lProp("CreditAccountType", 0));
			oPos.oMember.set_Prop("CreditAccount", oPPos.oMember.get_lProp("CreditAccount",0));
			oPos.oMember.set_Prop("BookingAmount", oPPos.oMember.get_cProp("BookingAmount",0));
			// The text is cut to 90 characters and gets the two-digit month part and the rest of
			// the period number appended. Example: period 5007 gives the text followed by " 07 5".
			oPos.oMember.set_Prop("BookingText", oPPos.oMember.get_sProp("BookingText","").Left(90) + " " + (oParams.lBookingPeriod % 1000).ToString("00") + " " + (oParams.lBookingPeriod / 1000).ToString());
			oPos.oMember.set_Prop("BookingMemo", oPPos.oMember.get_sProp("BookingMemo",""));
			// Tax fields are copied only when the template has a tax key; otherwise the session
			// defaults stay.
			if (oPPos.oMember.get_sProp("TaxKey", "").bIsNotNullOrEmpty()) {
				oPos.oMember.set_Prop("TaxType", oPPos.oMember.get_lProp("TaxType", 0));
				oPos.oMember.set_Prop("TaxDirection", oPPos.oMember.get_lProp("TaxDirection", 0));
				oPos.oMember.set_Prop("TaxKey", oPPos.oMember.get_lProp("TaxKey", 0));
				oPos.oMember.set_Prop("TaxAmount", oPPos.oMember.get_cProp("TaxAmount",0));
			}
			oPos.oMember.set_Prop("OpenItemType", oPPos.oMember.get_lProp("OpenItemType", 0));
			oPos.oMember.set_Prop("BookingSplitNet", oPPos.oMember.get_lProp("BookingSplitNet", 0));
			oPos.oMember.set_Prop("BalanceCarry", oPPos.oMember.get_lProp("BalanceCarry", 0));

			//Create new OpenItem if type=1,3
			if (oPos.oMember.get_lProp("OpenItemType",0).Equals(1) || oPos.oMember.get_lProp("OpenItemType",0).Equals(3)) {
				//Create new item
				SessionPosOpenItem oItem = new SessionPosOpenItem();
				// Open item types 1 and 3 create a new open item, numbered with the same '.index'
				// suffix as the document so each period's item is distinct.
				oItem.bInitCreation(oClientInfo, oPos);
				oItem.oMember.set_Prop("OpenItemNumber", StringFunctions.Right(oPPos.oMember.get_sProp("OpenItemNumber", "") + "." + lPosIndex.ToString(), 50));
				if (oPPos.oMember.get_lProp("PaymentCondition", 0) != 0)
					oItem.bSetPaymentCondition(oClientInfo, oPPos.oMember.get_lProp("PaymentCondition", 0));
				oPos.oOpenItems.bAdd(oItem, -1);
			}
			//Create Payment if type=2,4
			if (oPos.oMember.get_lProp("OpenItemType", 0).Equals(2) || oPos.oMember.get_lProp("OpenItemType", 0).Equals(4)) {
				//Create new item
				SessionPosOpenItem oItem = new SessionPosOpenItem();
				// Types 2 and 4 create a payment instead. It keeps the template's open item number
				// unchanged so it refers to the existing item, and pays the booking amount.
				oItem.bInitCreation(oClientInfo, oPos);
				oItem.oMember.set_Prop("OpenItemNumber", oPPos.oMember.get_sProp("OpenItemNumber", ""));
				oItem.oMember.set_Prop("PayedAmount", oPPos.oMember.get_cProp("BookingAmount", 0));
				oPos.oOpenItems.bAdd(oItem, -1);
			}

			//CostAccs
			SessionPosCostAcc oCostPos;
			// Copies of the template's cost rows get their IDs cleared so they do not carry over
			// the template's row or parent IDs.
			foreach (SessionPosCostAcc oPCostPos in oPPos.oCostAccs) {
				oCostPos = new SessionPosCostAcc();
				oCostPos.oMember.gbNew(oPCostPos.oMember);
				oCostPos.oMember.set_Prop("PosID", 0);
				oCostPos.oMember.set_Prop("SessionPosID", 0);
				oPos.oCostAccs.bAdd(oCostPos, -1);
			}

			//Splits
			SessionPosSplit oSplit;
			foreach (SessionPosSplit oPSplit in oPPos.oSplits) {
				oSplit = new SessionPosSplit();
				oSplit.oMember.gbNew(oPSplit.oMember);
				oSplit.oMember.set_Prop("SplitPosID", 0);
				oSplit.oMember.set_Prop("SessionPosID", 0);
				oPos.oSplits.bAdd(oSplit, -1);
			}
			
			//Währung auf letzten Stand setzen
			oPos.oMember.set_Prop("CurrUnit", oPPos.oMember.get_sProp("CurrUnit",""));

			//Speichern
			oPos.bSave(oClientInfo, true, true);

			// Success is judged by a nonzero PosID after the save, not by the result of bSave.
			Int32 lNewSessionPosID = oPos.oMember.get_lProp("PosID", 0);
			oParams.lLastSessionPosID = lNewSessionPosID;
			// The journal row is what the duplicate check at the top looks for. Its PosIndex feeds
			// the MAX used for the next suffix.
			if (!lNewSessionPosID.Equals(0)) {
				//Verknüpfung zwischen zu verarbeitender Position und erstellter Buchung herstellen
				String sSql = "INSERT INTO tdPeriodicBookingJournal(PosID,SessionPosID,Period,PosIndex)" +
					"VALUES(" + lPosID.ToString() + "," + lNewSessionPosID.ToString() + "," + oParams.lBookingPeriod.ToString() + "," + lPosIndex.ToString() + ")";
				DataMethods2.glDBExecute(oClientInfo, sSql);
				return true;
			} 

			return false;

		}

	}

}
