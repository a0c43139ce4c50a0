/*
 * The public methods choose the customer side (tdOpenItemsDebtMain, account type 2) or the
 * supplier side (tdOpenItemsCredMain, type 3) and pass the work to private helpers, each of which
 * writes or deletes tdBookingJournalPos rows. The payment methods first post the payment on the
 * open item through OIDebtAccounting or OICredAccounting with booking source FMS. Only when that
 * posting succeeds do they convert the payment to the home currency and journal it. Exchange-rate
 * rows carry the open item's sub id, which is the only key the delete helper uses to find them.
 */
using System;
using dorrador.BusinessTasks.OpenItems.Accounting;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.OpenItems.TransferAccounting.FMS
{
	/// <summary>
	/// Bookings of the financials edition (FMS) that the open items cause: the home-currency rest
	/// left on a combined open item in a foreign currency is booked in tdBookingJournalPos between
	/// the customer (2) or supplier (3) and the exchange-rate account of the setting
	/// AccountCurrRateWinLoss, marked with the open item's sub row; a payment is posted on its
	/// open item as an FMS booking and journalled between the bank account and the customer or
	/// supplier, a remainder that completes the item against the completed account.
	/// </summary>
	public class OpenItemBooking
	{
		/// <summary>
		/// Customer side: the header comes from tdOpenItemsDebtMain, and the customer becomes the
		/// booked account with account type 2.
		/// </summary>
		public static bool gbBookOpenItemCombineDebtCurrRateWinLoss(ClientInfo oClientInfo, int lOpenItemID, int lOpenItemSubID)
		{
			return mbBookCurrRateWinLoss(oClientInfo, "Debt", 2, "CustomerID", lOpenItemID, lOpenItemSubID);
		}

		/// <summary>
		/// Supplier side: the header comes from tdOpenItemsCredMain, and the supplier becomes the
		/// booked account with account type 3.
		/// </summary>
		public static bool gbBookOpenItemCombineCredCurrRateWinLoss(ClientInfo oClientInfo, int lOpenItemID, int lOpenItemSubID)
		{
			return mbBookCurrRateWinLoss(oClientInfo, "Cred", 3, "SupplierID", lOpenItemID, lOpenItemSubID);
		}

		/// <summary>
		/// Rows are found by sub id alone, so the debt and credit deletions share one helper and
		/// differ only in name.
		/// </summary>
		public static bool gbDeleteOpenItemCombineDebtCurrRateWinLoss(ClientInfo oClientInfo, int lOpenItemSubID, int lOpenItemSubIDTarget)
		{
			return mbDeleteCurrRateWinLoss(oClientInfo, lOpenItemSubID, lOpenItemSubIDTarget);
		}

		public static bool gbDeleteOpenItemCombineCredCurrRateWinLoss(ClientInfo oClientInfo, int lOpenItemSubID, int lOpenItemSubIDTarget)
		{
			return mbDeleteCurrRateWinLoss(oClientInfo, lOpenItemSubID, lOpenItemSubIDTarget);
		}

		public static bool gbBookPaymentDebt(ClientInfo oClientInfo, int lOpenItemID, DateTime dtPaymentDate, string sCurrUnit, decimal cPayment, decimal cCashDiscount,
			bool bSetCompleted, int lAccountID, string sDocumentNr, int lDivisionNr, int lCompletedAccountID, bool bProposal, string sBookingText, DateTime dtBookingDate = default(DateTime))
		{
			// Without a valid booking date the client's booking date is used; that date then
			// drives the posting, the currency conversion and the journal period.
			if (!DataTypeFunctions.gbDate(dtBookingDate))
				dtBookingDate = oClientInfo.oClientProperties.dtBookingDate;
			decimal cRemain = 0, cRemainInternal = 0;
			// A failed posting returns false before any journal row is written.
			if (!OIDebtAccounting.gbAddPaymentEx(oClientInfo, lOpenItemID, dtPaymentDate, sCurrUnit, cPayment, cCashDiscount, bSetCompleted, lAccountID, sDocumentNr,
				true, 0, (int)wfEnumBookingSources.wfBookingSourceFMS, ref cRemain, ref cRemainInternal, dtBookingDate))
				return false;
			int lCustomerID = DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdOpenItemsDebtMain", "OpenItemID=" + lOpenItemID, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			decimal cInternal = Currencies.gcCurrConvert(oClientInfo, cPayment, dtBookingDate, sCurrUnit, 0, "", 0, true);
			// The bank account is debited with the converted payment against the customer. A
			// second row for the completed account follows only when the remainder is non-zero and
			// the first insert succeeded, because && stops at a false. The remainder is entered as
			// a debit with the sign gbAddPaymentEx returned.
			return mbJournal(oClientInfo, lAccountID, 2, lCustomerID, lDivisionNr, dtBookingDate, cInternal, 0m, sBookingText)
				&& (cRemainInternal == 0 || mbJournal(oClientInfo, lCompletedAccountID, 2, lCustomerID, lDivisionNr, dtBookingDate, cRemainInternal, 0m, sBookingText));
		}

		/// <summary>
		/// Unlike the debt side, the booking date has no default and is used as given.
		/// </summary>
		public static bool gbBookPaymentCred(ClientInfo oClientInfo, int lOpenItemID, DateTime dtPaymentDate, string sCurrUnit, decimal cPayment, decimal cCashDiscount,
			bool bSetCompleted, int lAccountID, string sDocumentNr, int lDivisionNr, int lCompletedAccountID, DateTime dtBookingDate, string sBookingText)
		{
			decimal cRemain = 0, cRemainInternal = 0;
			if (!OICredAccounting.gbAddPaymentEx(oClientInfo, lOpenItemID, dtPaymentDate, sCurrUnit, cPayment, cCashDiscount, bSetCompleted, lAccountID, sDocumentNr,
				true, 0, (int)wfEnumBookingSources.wfBookingSourceFMS, ref cRemain, ref cRemainInternal, dtBookingDate))
				return false;
			int lSupplierID = DataMethods.glGetDBValue(oClientInfo, "SupplierID", "tdOpenItemsCredMain", "OpenItemID=" + lOpenItemID, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			decimal cInternal = Currencies.gcCurrConvert(oClientInfo, cPayment, dtBookingDate, sCurrUnit, 0, "", 0, true);
			// Supplier payments go to the credit column: the bank account is credited against the
			// supplier, and a non-zero remainder credits the completed account.
			return mbJournal(oClientInfo, lAccountID, 3, lSupplierID, lDivisionNr, dtBookingDate, 0m, cInternal, sBookingText)
				&& (cRemainInternal == 0 || mbJournal(oClientInfo, lCompletedAccountID, 3, lSupplierID, lDivisionNr, dtBookingDate, 0m, cRemainInternal, sBookingText));
		}

		/// <summary>
		/// Writes one journal row whose own side always has AccountType 1 and whose contra side is
		/// the given customer (2) or supplier (3); returns true only when exactly one row was
		/// inserted.
		/// </summary>
		private static bool mbJournal(ClientInfo oClientInfo, int lAccountID, int lContraAccountType, int lContraAccountID, int lDivisionNr, DateTime dtBookingDate, decimal cDebit, decimal cCredit, string sBookingText)
		{
			QueryParams oParams = new QueryParams("PosID", RecordID.glGetNextRecordID(oClientInfo, "tdBookingJournalPos"));
			oParams.AddParam("AccountID", lAccountID);
			oParams.AddParam("ContraAccountType", lContraAccountType);
			oParams.AddParam("ContraAccountID", lContraAccountID);
			oParams.AddParam("DivisionNr", lDivisionNr);
			oParams.AddParam("BookingDate", dtBookingDate);
			oParams.AddParam("BookingPeriod", Period.glDate2Period(oClientInfo, dtBookingDate));
			oParams.AddParam("Debit", cDebit);
			oParams.AddParam("Credit", cCredit);
			oParams.AddParam("BookingText", sBookingText ?? "");
			return DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdBookingJournalPos(PosID,AccountType,AccountID,ContraAccountType,ContraAccountID,DivisionNr,BookingDate,BookingPeriod,DebitAmountInternal,CreditAmountInternal,BookingText) " +
				"VALUES (@PosID,1,@AccountID,@ContraAccountType,@ContraAccountID,@DivisionNr,@BookingDate,@BookingPeriod,@Debit,@Credit,@BookingText)", oParams) == 1;
		}

		/// <summary>
		/// sSide completes the header table name (Debt or Cred) and sAccountField names its partner
		/// column; RestInternal is the home-currency amount still open after invoices, payments and
		/// cash discounts.
		/// </summary>
		private static bool mbBookCurrRateWinLoss(ClientInfo oClientInfo, string sSide, int lAccountType, string sAccountField, int lOpenItemID, int lOpenItemSubID)
		{
			Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, sAccountField + ",DivisionNr,SumInvoicedInternal-SumPayedInternal-SumCashDiscountInternal AS RestInternal",
				"tdOpenItems" + sSide + "Main", "OpenItemID=@OpenItemID", new QueryParams("OpenItemID", lOpenItemID));
			// An unknown open item returns false without adding an error.
			if (rs.EOF)
				return false;
			int lContraAccountID = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='AccountCurrRateWinLoss' AND DivisionNr=" + rs["DivisionNr"].lValue, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			// 0 means the division has no exchange-rate account set, which is reported as an
			// error.
			if (lContraAccountID == 0)
			{
				oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Kein Konto für Kursdifferenzen eingestellt."), "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
				return false;
			}
			// The sign of the rest picks the column: a rest of 12.40 is credited to the customer
			// or supplier account, a rest of -5 is debited as 5, and a rest of 0 still writes a
			// row with both columns 0.
			decimal cRest = rs["RestInternal"].cValue;
			QueryParams oParams = new QueryParams("PosID", RecordID.glGetNextRecordID(oClientInfo, "tdBookingJournalPos"));
			// Here the customer or supplier is the booked account and the exchange-rate account is
			// the contra side with type 1, the mirror image of mbJournal.
			oParams.AddParam("AccountType", lAccountType);
			oParams.AddParam("AccountID", rs[sAccountField].lValue);
			oParams.AddParam("ContraAccountID", lContraAccountID);
			oParams.AddParam("DivisionNr", rs["DivisionNr"].lValue);
			oParams.AddParam("BookingDate", oClientInfo.oClientProperties.dtBookingDate);
			oParams.AddParam("BookingPeriod", Period.glDate2Period(oClientInfo, oClientInfo.oClientProperties.dtBookingDate));
			oParams.AddParam("Debit", cRest < 0 ? -cRest : 0m);
			oParams.AddParam("Credit", cRest > 0 ? cRest : 0m);
			// The sub id lets mbDeleteCurrRateWinLoss find this row again.
			oParams.AddParam("OpenItemSubID", lOpenItemSubID);
			return DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdBookingJournalPos(PosID,AccountType,AccountID,ContraAccountType,ContraAccountID,DivisionNr,BookingDate,BookingPeriod,DebitAmountInternal,CreditAmountInternal,OpenItemSubID) " +
				"VALUES (@PosID,@AccountType,@AccountID,1,@ContraAccountID,@DivisionNr,@BookingDate,@BookingPeriod,@Debit,@Credit,@OpenItemSubID)", oParams) == 1;
		}

		private static bool mbDeleteCurrRateWinLoss(ClientInfo oClientInfo, int lOpenItemSubID, int lOpenItemSubIDTarget)
		{
			QueryParams oParams = new QueryParams("SubID", lOpenItemSubID);
			oParams.AddParam("SubIDTarget", lOpenItemSubIDTarget);
			// Rows of either sub id are deleted; a count of 0 still returns true, so deleting when
			// nothing was booked succeeds.
			return DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdBookingJournalPos WHERE OpenItemSubID IN (@SubID,@SubIDTarget)", oParams) >= 0;
		}
	}
}
