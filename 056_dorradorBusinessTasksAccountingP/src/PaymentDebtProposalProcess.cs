/*
 * Runs a debt payment proposal batch inside one database transaction. The main overload first
 * checks its arguments and the batch state. It then deletes stale positions and raises a
 * before-event that can cancel the run. Next it either books every batch position or only marks
 * each one as processed. Last, it sets the batch state and booking date and commits. Failures
 * return false, mostly with a translated message added to oClientInfo.oErrors.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;

using System;

using dorrador.BusinessTasks.OpenItems.Accounting;
using dorrador.BusinessTasks.OpenItems.TransferAccounting.FMS;

namespace dorrador.BusinessTasks.Accounting.PaymentProposal {
	public class PaymentDebtProposalProcess {
		/// <summary>
		/// Passes 0 for lCombineItems and false for bKonfipay to the full overload.
		/// </summary>
		public static bool gbProcessProposalBatch(ClientInfo oClientInfo, int lBatchID, int lBankAccountID, int lOutputType, int lBookingMode, DateTime dtBookingDate) {
			return gbProcessProposalBatch(oClientInfo, lBatchID, lBankAccountID, lOutputType, lBookingMode, dtBookingDate, 0, false);
		}
		/// <summary>
		/// Passes false for bKonfipay to the full overload.
		/// </summary>
		public static bool gbProcessProposalBatch(ClientInfo oClientInfo, int lBatchID, int lBankAccountID, int lOutputType, int lBookingMode, DateTime dtBookingDate, int lCombineItems) {
			return gbProcessProposalBatch(oClientInfo, lBatchID, lBankAccountID, lOutputType, lBookingMode, dtBookingDate, lCombineItems, false);
		}
		public static bool gbProcessProposalBatch(ClientInfo oClientInfo, int lBatchID, int lBankAccountID, int lOutputType, int lBookingMode, DateTime dtBookingDate, int lCombineItems, bool bKonfipay) {
			bool bAccounting;
			// When the FMS edition is present, positions are booked through
			// OpenItemBooking.gbBookPaymentDebt, which also gets the division, revenue account and
			// booking text. Otherwise they go through OIDebtAccounting.gbAddPaymentEx.
			bAccounting = Editions.gbCheckDBEditions(oClientInfo, "FMS");

			if (lBatchID == 0) {
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler bei der Übergabe der Stapel-Kennung."));
				return false;
			}

			if (lBankAccountID == 0) {
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie eine Hausbank an."));
				return false;
			}
			if (lOutputType == 0) {
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler bei der Übergabe des Ausgabeformats."));
				return false;
			}
			// A valid booking date is required only when lBookingMode is nonzero. Mode 0 books
			// nothing and only marks positions.
			if (lBookingMode != 0 && !DataTypeFunctions.gbDate(dtBookingDate)) {
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie ein gültiges Buchungsdatum an."));
				return false;
			}

			// BatchState -1 is written at the end of a successful run, so a second call for the
			// same batch stops here before any transaction is opened.
			if (DataMethods.gbDBExists(oClientInfo, "1", "tdPaymentDebtBatches", "BatchState=-1 AND BatchID=" + lBatchID.ToString(), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)) {
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Der Stapel wurde bereits ausgeführt."));
				return false;
			}

			// From here on, the bookings and flag updates either commit together or are rolled
			// back.
			if (!oClientInfo.oDataConn.gbBeginTrans(oClientInfo)) {
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Öffnen der Transaktion."));
				return false;
			}
			// Altlasten des letzten Laufs entfernen
			System.Text.StringBuilder oSB = new System.Text.StringBuilder("DELETE FROM tdPaymentDebtBatchPos FROM tdPaymentDebtBatchPos pbp LEFT JOIN");
			oSB.Append(" tdOpenItemsDebtMain oi ON pbp.OpenItemID = oi.OpenItemID");
			// The LEFT JOIN finds no open item for a position whose item is gone, so such
			// positions are deleted along with unprocessed ones (ProcessFlag 0 or NULL). Positions
			// with any other flag are kept.
			oSB.Append(" WHERE (ProcessFlag=0 OR ProcessFlag IS NULL OR oi.OpenItemID IS NULL) AND pbp.BatchID="); oSB.Append(lBatchID);
			DataMethods2.glDBExecute(oClientInfo, oSB.ToString());


			// oArgs hands the run parameters to the before-event. A handler can set the "Error"
			// property to true to abort the run.
			DynamicObject oArgs = new DynamicObject();

			oArgs.set_Prop("BatchID", lBatchID);
			oArgs.set_Prop("BankAccountID", lBankAccountID);
			oArgs.set_Prop("OutputType", lOutputType);
			oArgs.set_Prop("BookingMode", lBookingMode);
			oArgs.set_Prop("BookingDate", dtBookingDate);
			oArgs.set_Prop("CombineOpenItems", lCombineItems);
			oArgs.set_Prop("Konfipay", bKonfipay);

			SysEvents.gbRaiseBeforeEventObject(oClientInfo, "PaymentDebtProposal", "ProcessProposalBatch", "", oArgs);
			// On an event error the transaction is rolled back and no message is added here.
			if (oArgs.get_bProp("Error", false)) {
				oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
				return false;
			}


			if (lBookingMode != 0) {

				Recordset oBatchPos;
				bool booked;
				int lImpAccountID;
				string sVoucher;

				int lDivisionNumber = DataMethods.glGetDBValue(oClientInfo, "DivisionNumber", "tdPaymentDebtBatches", "BatchID=" + lBatchID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				// The batch number is the default voucher for every position.
				sVoucher = DataMethods.gsGetDBValue(oClientInfo, "BatchNumber", "tdPaymentDebtBatches", "BatchID=" + lBatchID.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

				// Mode 2 books against the bank's impersonal account. Any other nonzero mode, for
				// example 1, uses the bank's cash transfer account. A missing account aborts the
				// run with a rollback.
				if (lBookingMode == 2) {
					lImpAccountID = DataMethods.glGetDBValue(oClientInfo, "ImpersonalAccountID", "tdBankAccounts ba INNER JOIN tdImpersonalAccounts ia ON ia.AccountID=ba.ImpersonalAccountID", "BankAccountID=" + lBankAccountID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					if (lImpAccountID == 0) {
						oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
						oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Das Sachkonto für die Hausbank konnte nicht ermittelt werden."));
						return false;
					}
				}
				else {
					lImpAccountID = DataMethods.glGetDBValue(oClientInfo, "CashTransferAccountID", "tdBankAccounts ba INNER JOIN tdImpersonalAccounts ia ON ia.AccountID=ba.CashTransferAccountID", "BankAccountID=" + lBankAccountID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					if (lImpAccountID == 0) {
						oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
						oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Das Sachkonto Geldtransit für die Hausbank konnte nicht ermittelt werden."));
						return false;
					}
				}

				oBatchPos = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPaymentDebtBatchPos", "BatchID=" + lBatchID.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

				while (!oBatchPos.EOF) {
					// With booking number type 1, each position uses its open item number as
					// voucher instead of the batch number.
					if (PaymentDebtBaseData.lBookingNumberType(oClientInfo) == 1) sVoucher = DataMethods.gsGetDBValue(oClientInfo, "OpenItemNr", "tdOpenItemsDebtMain", "OpenItemID=" + oBatchPos["OpenItemID"].lValue.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

					if (bAccounting) {
						booked = OpenItemBooking.gbBookPaymentDebt(oClientInfo, //Sys-Kennung
							oBatchPos["OpenItemID"].lValue, // OPID
							dtBookingDate, // Buchungsdatum
							oBatchPos["CurrUnit"].sValue, // Währung
							oBatchPos["PaymentAmount"].cValue, // Betrag
							oBatchPos["CashDiscountAmount"].cValue, // Skonto
							oBatchPos["SetCompleted"].bValue, // SetExecuted
							lImpAccountID, // Hausbank
							sVoucher, // Belegnummer
							lDivisionNumber, // Betriebsstätte
							oBatchPos["CompletedAccountID"].lValue, // Sachkonto Erlös lt. Stapel
							true,
							oBatchPos["BookingText"].sValue
							);
					}
					else
						booked = OIDebtAccounting.gbAddPaymentEx(oClientInfo, //Sys-Kennung
							oBatchPos["OpenItemID"].lValue, // OPID
							dtBookingDate, // Buchungsdatum
							oBatchPos["CurrUnit"].sValue, // Währung
							oBatchPos["PaymentAmount"].cValue, // Betrag
							oBatchPos["CashDiscountAmount"].cValue, // Skonto
							oBatchPos["SetCompleted"].bValue, // SetExecuted
							lImpAccountID, // Hausbank
							sVoucher // Belegnummer
							);

					// ProcessFlag 2 marks a booked position and 3 marks a failed one. Positions
					// with these flags survive the cleanup at the start of the next run.
					if (booked) {
						string sOptSet = "ErrorText=NULL,ProcessFlag=2";
						DataMethods2.glDBUpdate(oClientInfo, "tdPaymentDebtBatchPos", sOptSet, "PosID=" + oBatchPos["PosID"].lValue.ToString());
					}
					else {
						// The first failing position rolls back every earlier booking and flag
						// update of this run.
						oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
						// The error update below runs after the rollback, so the failure text and
						// flag 3 persist for this position even though the bookings were undone.
						string sError = oClientInfo.oErrors.sErrText();
						// If the booking routine left no error text, a generic message is stored
						// instead.
						if (sError.bIsNullOrEmpty()) sError = Dictionary.gsTranslate(oClientInfo, "Fehler beim Verbuchen des Offenen Posten");
						string sOptSet = "ErrorText=" + DataTools.gsStr2Sql(sError) + " ,ProcessFlag=3";
						DataMethods2.glDBUpdate(oClientInfo, "tdPaymentDebtBatchPos", sOptSet, "PosID=" + oBatchPos["PosID"].lValue.ToString());
						return false;

					}
					oBatchPos.MoveNext();
				}
			}
			else {

				Recordset oBatchPos;
				// Without booking, every remaining position of the batch is simply flagged as
				// processed (2).
				oBatchPos = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPaymentDebtBatchPos", "BatchID=" + lBatchID.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

				while (!oBatchPos.EOF) {
					string sOptSet = "ErrorText=NULL,ProcessFlag=2";
					DataMethods2.glDBUpdate(oClientInfo, "tdPaymentDebtBatchPos", sOptSet, "PosID=" + oBatchPos["PosID"].lValue.ToString());
					oBatchPos.MoveNext();
				}
			}

			// Marks the batch as executed, which blocks later runs at the check above. It stores
			// dtBookingDate even in mode 0, where the date was not validated.
			DataMethods2.glDBUpdate(oClientInfo, "tdPaymentDebtBatches", "BatchState=-1, BookingDate = " + dtBookingDate.gs2Sql(), "BatchID=" + lBatchID.ToString());

			// If the commit fails, an error is added and false is returned, although every
			// position was already handled.
			if (!oClientInfo.oDataConn.gbCommitTrans(oClientInfo)) {
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Abschließen der Transaktion."));
				return false;
			}

			return true;
		}
	}
}
