using System;

using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using dorrador.Sys.Main;
using dorrador.Sys.Workflow;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using static dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.OpenItems.Accounting
{
	/// <summary>
	/// Kurzbeschreibung für OpenItemsAccounting.
	/// </summary>
	public class OIDebtAccounting
	{
		/// <summary>
		/// Passes bCreateNullOP=false, so an item whose cInvoice is zero is skipped and reported as
		/// success without any row being written.
		/// </summary>
		public static bool gbAddNewOpenItem(ClientInfo oClientInfo, OpenItem oOpenItem, ref string sError)
		{
			return gbAddNewOpenItem(oClientInfo, oOpenItem, ref sError, false);
		}

		/// <param name="oClientInfo"></param>
		/// <param name="oOpenItem"></param>
		/// <param name="bCreateNullOP">set if no openitemsub should be created</param>
		public static bool gbAddNewOpenItem(ClientInfo oClientInfo, OpenItem oOpenItem, ref string sError
			, bool bCreateNullOP)
		{
			string sSql;
			int lOpenItemID;
			int lOpenItemSubID;
			bool bOrderOpen = false;
			
			try
			{
				// When cInvoice is zero the call returns true and writes nothing, unless
				// bCreateNullOP is set. In that case a header row is written below but no sub row,
				// because the sub insert is guarded by cInvoice != 0.
				if (oOpenItem.cInvoice == 0 && !bCreateNullOP) { return true; }

				// The VALUES list follows the column list one to one. oOpenItem.lAccountID is
				// stored as CustomerID, and the due dates, payment terms, credit card data and
				// cash-discountable fields are copied straight from oOpenItem.
				lOpenItemID = RecordID.glGetNextRecordID(oClientInfo, "tdOpenItemsDebtMain");
				// find local DueDates for the OpenItem:
				sSql = "INSERT INTO tdOpenItemsDebtMain (OpenItemID, OpenItemNr, BookingID, BookingSource, DivisionNr, Period, CustomerID, InitialDate, AddressID, DocumentNr, DueDate, DueDateCashDiscount1, DueDateCashDiscount2, PaymentCondition, CollectionType, PaymentTarget, CashDiscountDuration1, CashDiscountDuration2, CashDiscountPercentage1, CashDiscountPercentage2, RepresentativeID, CurrUnit, SumInvoiced, SumInvoicedInternal, CreditCard, CreditCardNumber, CreditCardCheckNumber, CreditCardValidTo, CreditCardPermission, CreditCardHolder, TaxKey, OPBankDataID, ReferenceText, HasSumCashDiscountable,SumInvoicedCashDiscountable, InitialSalesOrderID)";
				sSql = sSql + " VALUES (" +
					lOpenItemID.ToString() +
					" , " + DataTools.gsStr2Sql(oOpenItem.sOpenItemNr) +
					", " + oOpenItem.lBookingID.ToString() +
					", " + oOpenItem.lBookingSource.ToString() +
					", " + oOpenItem.lDivisionNr.ToString() +
					", " + oOpenItem.lPeriod.ToString() +
					", " + oOpenItem.lAccountID.ToString() +
					", " + DataTools.gsDate2Sql(oOpenItem.dtInitialDate) +
					", " + oOpenItem.lAddressID.ToString() +
					", " + DataTools.gsStr2Sql(oOpenItem.sDocumentNr) +
					", " + DataTools.gsDate2Sql(oOpenItem.dtDueDate) +
					", " + DataTools.gsDate2Sql(oOpenItem.dtDueDateCashDiscount1) +
					", " + DataTools.gsDate2Sql(oOpenItem.dtDueDateCashDiscount2) +
					", " + oOpenItem.lPaymentCondition.ToString() +
					", " + DataTools.gsStr2Sql(oOpenItem.sCollectionType) +
					", " + oOpenItem.lPaymentTarget.ToString() +
					", " + oOpenItem.lCashDiscountDuration1.ToString() +
					", " + oOpenItem.lCashDiscountDuration2.ToString() +
					", " + DataTypeFunctions.Str(oOpenItem.cCashDiscountPercentage1) +
					", " + DataTypeFunctions.Str(oOpenItem.cCashDiscountPercentage2) +
					", " + oOpenItem.lRepresentativeID.ToString() +
					", " + DataTools.gsStr2Sql(oOpenItem.sCurrUnit) +
					", " + DataTypeFunctions.Str(oOpenItem.cInvoice) +
					", " + DataTypeFunctions.Str(oOpenItem.cInvoiceInternal) ; 
                // InitialSalesOrderID comes from mlGetInitialSalesOrderID. For a sales-order
                // booking it is the booking itself, for a booking-session position it is the
                // referenced sales order, and otherwise it is 0.
                sSql = sSql + ", " + DataTools.gsStr2Sql(oOpenItem.sCreditCard) +
                    ", " + DataTools.gsStr2Sql(oOpenItem.sCreditCardNumber) +
                    ", " + DataTools.gsStr2Sql(oOpenItem.sCreditCardCheckNumber) +
                    ", " + oOpenItem.lCreditCardValidTo.ToString() +
                    ", " + DataTools.gsStr2Sql(oOpenItem.sCreditCardPermission) +
                    ", " + DataTools.gsStr2Sql(oOpenItem.sCreditCardHolder) +
                    ", " + oOpenItem.lTaxKey.ToString() +
					", " + oOpenItem.lOPBankDataID.ToString() +
					"," + oOpenItem.sReferenceText.gs2Sql(100) +
					"," + oOpenItem.lHasSumCashDiscountable.ToString() +
					"," + DataTypeFunctions.Str(oOpenItem.cSumInvoicedCashDiscountable) +
					"," + mlGetInitialSalesOrderID(oClientInfo, oOpenItem).ToString() +
					")";

				// The header insert and the optional sub insert share one transaction. bOrderOpen
				// tells the catch block whether there is anything to roll back, since the ID
				// lookup and the SQL building above can throw before BeginTrans.
				oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
				bOrderOpen = true;
				DataMethods2.glDBExecute(oClientInfo, sSql);
				// The sub row stores cInvoice both as Invoiced and as InvoicedExternal, with the
				// item's own currency as CurrUnitExternal, so a new invoice is recorded in its own
				// currency on both sides. cInvoiceInternal is the home-currency amount.
				if (oOpenItem.cInvoice != 0)
				{
					lOpenItemSubID = RecordID.glGetNextRecordID(oClientInfo, "tdOpenItemsDebtSub");

					sSql = "INSERT INTO tdOpenItemsDebtSub (OpenItemSubID, OpenItemID, BookingID, BookingSource, DocumentNr, DocumentDate, BookingDate, CurrUnitExternal, Invoiced, InvoicedInternal, InvoicedExternal, HasSumCashDiscountable,SumInvoicedCashDiscountable) VALUES (" + lOpenItemSubID.ToString() +
						", " + lOpenItemID.ToString() +
						", " + oOpenItem.lBookingID.ToString() +
						", " + oOpenItem.lBookingSource.ToString() +
						", " + DataTools.gsStr2Sql(oOpenItem.sDocumentNr) +
						", " + DataTools.gsDate2Sql(oOpenItem.dtDocumentDate) +
						", " + DataTools.gsDate2Sql(oOpenItem.dtBookingDate) +
						", " + DataTools.gsStr2Sql(oOpenItem.sCurrUnit) +
						", " + DataTypeFunctions.Str(oOpenItem.cInvoice) +
						", " + DataTypeFunctions.Str(oOpenItem.cInvoiceInternal) +
						", " + DataTypeFunctions.Str(oOpenItem.cInvoice) +
						"," + oOpenItem.lHasSumCashDiscountable.ToString() +
						"," + DataTypeFunctions.Str(oOpenItem.cSumInvoicedCashDiscountable) +
						")";

					DataMethods2.glDBExecute(oClientInfo, sSql);
				}

				// The new ID is written back into oOpenItem, and the AddNewOpenItem event is
				// raised, only after a successful commit, so handlers see a stored item. A failed
				// commit returns false and leaves oOpenItem.lOpenItemID unchanged.
				if (oClientInfo.oDataConn.gbCommitTrans(oClientInfo)) {
					oOpenItem.lOpenItemID = lOpenItemID;
					DynamicObject oResult = new DynamicObject();
					oResult.set_Prop("OpenItem", oOpenItem);
					SysEvents.gbRaiseAfterEventObject(oClientInfo, "OpenItemDebAccounting",
						"AddNewOpenItem", "", oResult);

					return true;
				}
				else return false;
			}
			catch (Exception ex)
			{
				// Any failure is logged and the transaction is rolled back if it was begun. The
				// exception is then thrown again, so callers get either a committed item or an
				// exception.
				oClientInfo.LogSysEvent("Error in gbAddNewOpenItem: " + ex.Message);
				if (bOrderOpen) oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
				throw ex;
			}
		}

		/// <summary>
		/// This function will add a OpenItemSub, if necessary, to either the existing
		/// OpenItem in tdOpenItemMain, or create a new OI. 
		/// If you wish to use transferaccounting, at this point, make 
		/// sure that you stored the source of your values for the canceling (diff) and 
		/// the subchargement in the specijal tables for the transferaccounting.
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="oOpenItem"></param>
		/// <param name="lRefBookingID"></param>
		/// <returns></returns>
		public static bool gbAddEditOpenItem(ClientInfo oClientInfo, OpenItem oOpenItem, int lRefBookingID
			, ref string sError)
		{
			// Delegates with lRefOpenItemID 0, so the existing item is found by booking ID, item
			// number and booking source.
			return gbAddEditOpenItem(oClientInfo, oOpenItem, lRefBookingID, ref sError, 0);
		}

		/// <summary>
		/// Add a new payment/credit to the OI. 
		/// Important: If the CurrUnit of openitem differs from the currunit of the payment,
		/// a autom. subcharged/cancel will be created. Remember to set the right values for the later
		/// transferaccounting. 
		/// <para>
		/// If you wish to use transferaccounting, at this point, make 
		/// sure that you stored the source of your values for the canceling (diff) and 
		/// the subchargement in the specijal tables for the transferaccounting.</para>
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="oOpenItem"></param>
		/// <param name="lRefBookingID"></param>
		/// <param name="sError"></param>
		/// <param name="lRefOpenItemID"></param>
		/// <returns></returns>
		public static bool gbAddEditOpenItem(ClientInfo oClientInfo, OpenItem oOpenItem, int lRefBookingID,
			ref string sError, int lRefOpenItemID)
		{
			Recordset rs;
			string sSql;
			string sCurrUnit;
			double dCurrRate = 0;
			int lOpenItemID;
			int lOpenItemSubID;
			bool bNewAdded;

			bool bOrderOpen = false;
			decimal cInternal;
			int lBookingIDExisting;
			bool bCreated = false;

			try
			{
				// Lookup priority. An explicit lRefOpenItemID wins. Otherwise the item is matched
				// on OpenItemNr and BookingSource together with either this booking's own
				// BookingID (lRefBookingID 0) or lRefBookingID, which lets a later booking attach
				// to the item created by an earlier one.
				if (lRefOpenItemID != 0)
					sSql = "OpenItemID=" + lRefOpenItemID.ToString();
				else if (lRefBookingID == 0)
					sSql = "BookingID=" + oOpenItem.lBookingID.ToString()
					+ " AND OpenItemNr=" + DataTools.gsStr2Sql(oOpenItem.sOpenItemNr)
					+ " AND BookingSource=" + oOpenItem.lBookingSource.ToString();
				else
					sSql = "BookingID=" + lRefBookingID.ToString()
					+ " AND OpenItemNr=" + DataTools.gsStr2Sql(oOpenItem.sOpenItemNr)
					+ " AND BookingSource=" + oOpenItem.lBookingSource.ToString();

				rs = DataMethods.grsGetDBRecordset(oClientInfo, "OpenItemID, CurrUnit, BookingID, HasSumCashDiscountable, SumInvoicedCashDiscountable", "tdOpenItemsDebtMain"
					, sSql, "", "", wfEnumDataSources.wfDataSourceData);
				// This fallback applies only when nothing matched, no lRefOpenItemID was given and
				// the booking source is 0. It looks for a header with BookingID 0 and
				// BookingSource 0 that has the same item number and the same customer.
				if (rs.EOF && lRefOpenItemID == 0 && oOpenItem.lBookingSource == 0)
				{
					sSql = "BookingID=0"
						+ " AND OpenItemNr=" + DataTools.gsStr2Sql(oOpenItem.sOpenItemNr)
						+ " AND BookingSource=0"
						+ " AND CustomerID=" + oOpenItem.lAccountID;
					rs = DataMethods.grsGetDBRecordset(oClientInfo, "OpenItemID, CurrUnit, BookingID, HasSumCashDiscountable, SumInvoicedCashDiscountable"
						, "tdOpenItemsDebtMain", sSql, "", "", wfEnumDataSources.wfDataSourceData);
				}
				// No header was found, so the item is created as new. The result of
				// gbAddNewOpenItem, which runs its own transaction, is returned, and none of the
				// sum, due-date or batch updates below run in this case.
				if (rs.EOF)
				{
					bCreated = gbAddNewOpenItem(oClientInfo, oOpenItem, ref sError);
				}
				else
				{
					// Currency and ID are copied out of rs before rs is reassigned, first for the
					// sales-order rate and later for the sub-row sums.
					sCurrUnit = rs.get_Fields("CurrUnit").sValue;
					lOpenItemID = rs.get_Fields("OpenItemID").lValue;

					// A 0 here means the header has lost its booking, for example after
					// gbDeleteOpenItem cleared it. The sum UPDATE below then rebinds BookingID and
					// BookingSource to this booking.
					int lBookingIDNew = rs.get_Item("BookingID").lValue;

					// find the rate if it is a sales order:
					if (oOpenItem.lBookingSource == (int)wfEnumBookingSources.wfBookingSourceSalesOrder)
					{
						// For sales orders, CurrRate is read from the order named by the header's
						// BookingID. It is passed to gcCurrConvert as the rate of the header
						// currency when the amount has to be converted. A missing or non-numeric
						// CurrRate leaves dCurrRate at 0.
						rs = DataMethods.grsGetDBRecordset(oClientInfo, "CurrRate", "tdSalesOrders"
							, "OrderID=" + rs.get_Fields("BookingID").lValue, "", "", wfEnumDataSources.wfDataSourceData);
						if (!rs.EOF)
							if (DataTypeFunctions.IsNumeric(rs.get_Fields("CurrRate").Value))
								dCurrRate = rs.get_Fields("CurrRate").dValue;
					}
					// Next, cInternal becomes the amount in the header's currency sCurrUnit. If
					// the currencies match, it is cInvoice unchanged. If the header is in the home
					// currency of oOpenItem's period, it is cInvoiceInternal. Otherwise cInvoice
					// is converted from oOpenItem.sCurrUnit at oOpenItem.dCurrRate to sCurrUnit at
					// dCurrRate, on the booking date. Example: a USD header with a USD booking of
					// 250 gives 250; a home-currency header with cInvoiceInternal 230 gives 230.
					rs.Close();


					// if the currency is the same as the OP-value then do not convert
					if (sCurrUnit == oOpenItem.sCurrUnit)
						cInternal = oOpenItem.cInvoice;
					else if (sCurrUnit == Currencies.gsCurrUnitInternal(oClientInfo, oOpenItem.lPeriod))
						cInternal = oOpenItem.cInvoiceInternal;
					else
						cInternal = Currencies.gcCurrConvert(oClientInfo, oOpenItem.cInvoice, oOpenItem.dtBookingDate, oOpenItem.sCurrUnit
							, oOpenItem.dCurrRate, sCurrUnit, dCurrRate, true);


					// A zero amount adds no sub row and opens no transaction. The sums, due dates
					// and batch flags below are still rewritten, but outside a transaction, and
					// the method then reports success.
					if (cInternal != 0)
					{
						lOpenItemSubID = RecordID.glGetNextRecordID(oClientInfo, "tdOpenItemsDebtSub");

						// Invoiced holds the amount in the header currency. InvoicedExternal holds
						// the booking's own amount, with its currency in CurrUnitExternal, and
						// InvoicedInternal holds the home-currency amount.
						sSql = "INSERT INTO tdOpenItemsDebtSub (OpenItemSubID, OpenItemID, BookingID, BookingSource, DocumentNr, DocumentDate, BookingDate, CurrUnitExternal, Invoiced, InvoicedInternal, InvoicedExternal, HasSumCashDiscountable, SumInvoicedCashDiscountable) VALUES ("
							+ lOpenItemSubID.ToString()
							+ "," + lOpenItemID.ToString()
							+ "," + oOpenItem.lBookingID.ToString()
							+ "," + oOpenItem.lBookingSource.ToString()
							+ "," + DataTools.gsStr2Sql(oOpenItem.sDocumentNr)
							+ "," + DataTools.gsDate2Sql(oOpenItem.dtDocumentDate)
							+ "," + DataTools.gsDate2Sql(oOpenItem.dtBookingDate)
							+ "," + DataTools.gsStr2Sql(oOpenItem.sCurrUnit)
							+ "," + DataTypeFunctions.Str(cInternal)
							+ ", " + DataTypeFunctions.Str(oOpenItem.cInvoiceInternal)
							+ "," + DataTypeFunctions.Str(oOpenItem.cInvoice)
							+ "," + oOpenItem.lHasSumCashDiscountable.ToString()
							+ "," + DataTypeFunctions.Str(oOpenItem.cSumInvoicedCashDiscountable)
							+ ")";

						oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
						bOrderOpen = true;

						DataMethods2.glDBExecute(oClientInfo, sSql);

						// if cInternal < 0 we create a sub entry and a cancel entry 
						// to solve a currency rate problem
						if (cInternal < 0)
						{
							// A negative amount in a foreign currency equal to the header currency
							// gets a rate correction row. cInvoice is converted to home currency
							// at a rate derived from the header's SumInvoiced and
							// SumInvoicedInternal, and cInvoiceInternal is subtracted. A nonzero
							// difference becomes InvoicedInternal on a row with no item-currency
							// amounts, labelled with the "W-Korr." suffix and cut to 50
							// characters. Example: if that rate turns −100 into −90 and
							// cInvoiceInternal is −95, the row carries 5.
							string sHomeCurrUnit = Currencies.gsCurrUnitInternal(oClientInfo, oOpenItem.lPeriod);
							if (oOpenItem.sCurrUnit != sHomeCurrUnit && sCurrUnit == oOpenItem.sCurrUnit)
							{
								string sDocumentNrIntern;
								decimal cInvoicedInternalOfOrder;
								double dCurrRateOfOpenItem;
								int lOpenItemSubIDCancel;
								sDocumentNrIntern = oOpenItem.sDocumentNr + " (" + Dictionary.gsTranslate(oClientInfo, "W-Korr.") + ")";
								sDocumentNrIntern = StringFunctions.Left(sDocumentNrIntern, 50);
								// The header sums have not yet been re-summed at this point, so
								// the derived rate reflects the item as it stood before this
								// booking.
								rs = DataMethods.grsGetDBRecordset(oClientInfo
									, "InitialDate,SumInvoiced,SumInvoicedInternal"
									, "tdOpenItemsDebtMain", "OpenItemID=" + lOpenItemID
									, "", "", wfEnumDataSources.wfDataSourceData);
								if (!rs.EOF)
								{
									cInvoicedInternalOfOrder = 0;
									// A header whose SumInvoiced is 0 yields no rate, so
									// cInvoicedInternalOfOrder stays 0 and no correction row is
									// written.
									if (rs.get_Item("SumInvoiced").cValue != 0)
									{
										dCurrRateOfOpenItem = Currencies.gdCalcCurrRate(oClientInfo, oOpenItem.dtDocumentDate, sCurrUnit
											, rs.get_Item("SumInvoiced").cValue, rs.get_Item("SumInvoicedInternal").cValue);
										cInvoicedInternalOfOrder = Currencies.gcCurrConvert(oClientInfo, oOpenItem.cInvoice
											, oOpenItem.dtBookingDate, oOpenItem.sCurrUnit
											, dCurrRateOfOpenItem, "", 0, true);
										cInvoicedInternalOfOrder -= oOpenItem.cInvoiceInternal;
									}
									if (cInvoicedInternalOfOrder != 0)
									{
										lOpenItemSubIDCancel = RecordID.glGetNextRecordID(oClientInfo, "tdOpenItemsDebtSub");
										sSql = "INSERT INTO tdOpenItemsDebtSub (OpenItemSubID, OpenItemID, BookingID, BookingSource, DocumentDate, BookingDate, Payed, CashDiscount, InvoicedInternal, CurrUnitExternal, InvoicedExternal, AccountID, DocumentNr) VALUES ("
											+ lOpenItemSubIDCancel.ToString()
											+ "," + lOpenItemID.ToString()
											+ "," + oOpenItem.lBookingID.ToString()
											+ "," + oOpenItem.lBookingSource.ToString()
											+ "," + DataTools.gsDate2Sql(oOpenItem.dtBookingDate)
											+ "," + DataTools.gsDate2Sql(oOpenItem.dtDocumentDate)
											+ ",0,0"
											+ "," + DataTypeFunctions.Str(cInvoicedInternalOfOrder)
											+ "," + DataTools.gsStr2Sql(oOpenItem.sCurrUnit)
											+ ",0"
											+ "," + 0.ToString()
											+ "," + DataTools.gsStr2Sql(sDocumentNrIntern)
											+ ")";
										DataMethods2.glDBExecute(oClientInfo, sSql);

									}
								}

							}
						}
					}

					// Summenspeicherung:
					sSql = "SELECT Sum(Invoiced) AS SumInvoiced, Sum(Payed) AS SumPayed, Sum(CashDiscount) AS SumCashDiscount, Sum(CashDiscountInternal) AS SumCashDiscountInternal, Sum(InvoicedInternal) AS SumInvoicedInternal, Sum(PayedInternal) AS SumPayedInternal, Count(*) AS CountSub FROM tdOpenItemsDebtSub WHERE OpenItemID=" + lOpenItemID.ToString();
					// Totals are recomputed from all sub rows rather than adjusted step by step,
					// so the header mirrors the subs after this call. Completed is set when the
					// internal invoiced and paid sums are equal, or when the invoiced sum equals
					// paid plus cash discount. Example: invoiced 100, paid 97, discount 3 gives
					// Completed.
					rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
					bNewAdded = (rs.get_Fields("SumInvoicedInternal").cValue == rs.get_Fields("SumPayedInternal").cValue)
						|| (rs.get_Fields("SumInvoiced").cValue == rs.get_Fields("SumPayed").cValue + rs.get_Fields("SumCashDiscount").cValue);

					// Besides the sums, credit card data, tax key, bank data ID and reference text
					// are overwritten with this booking's values.
					sSql = "UPDATE tdOpenItemsDebtMain SET " +
						" SumInvoiced=" + (rs.get_Fields("SumInvoiced").cValue.gs2Sql()) +
						", SumPayed=" + (rs.get_Fields("SumPayed").cValue.gs2Sql()) +
						", SumCashDiscount=" + (rs.get_Fields("SumCashDiscount").cValue.gs2Sql()) +
						", SumCashDiscountInternal=" + (rs.get_Fields("SumCashDiscountInternal").cValue.gs2Sql()) +
						", SumInvoicedInternal=" + (rs.get_Fields("SumInvoicedInternal").cValue.gs2Sql()) +
						", SumPayedInternal=" + (rs.get_Fields("SumPayedInternal").cValue.gs2Sql()) +
						", Completed=" + DataTypeFunctions.glCInt(bNewAdded) +
						", CreditCard=" + DataTools.gsStr2Sql(oOpenItem.sCreditCard) +
						", CreditCardNumber=" + DataTools.gsStr2Sql(oOpenItem.sCreditCardNumber) +
						", CreditCardCheckNumber=" + DataTools.gsStr2Sql(oOpenItem.sCreditCardCheckNumber) +
						", CreditCardValidTo=" + oOpenItem.lCreditCardValidTo.ToString() +
						", CreditCardPermission=" + DataTools.gsStr2Sql(oOpenItem.sCreditCardPermission) +
						", CreditCardHolder=" + DataTools.gsStr2Sql(oOpenItem.sCreditCardHolder) +
						", TaxKey=" + oOpenItem.lTaxKey.ToString() +
						", OPBankDataID=" + oOpenItem.lOPBankDataID.ToString() +
						", ReferenceText=" + oOpenItem.sReferenceText.gs2Sql(100);

					// When only one sub row exists, period, initial date, currency and
					// representative are also taken from this booking. With more rows, these
					// header fields keep their earlier values.
					if (rs.get_Fields("CountSub").lValue == 1)
						sSql = sSql + ", Period=" + oOpenItem.lPeriod.ToString() +
							", InitialDate=" + DataTools.gsDate2Sql(oOpenItem.dtInitialDate) +
							", CurrUnit=" + DataTools.gsStr2Sql(oOpenItem.sCurrUnit)
							+ ", RepresentativeID=" + oOpenItem.lRepresentativeID.ToString()
							;
					if (lBookingIDNew == 0)
						sSql = sSql + ", BookingSource=" + oOpenItem.lBookingSource.ToString()
							+ ", BookingID=" + oOpenItem.lBookingID.ToString();
					sSql = sSql + " WHERE OpenItemID=" + lOpenItemID.ToString();
					DataMethods2.glDBExecute(oClientInfo, sSql);

					//***** Update Duedates for OP *****
					if (oOpenItem.cInvoice > 0)
					{
						// SumCashDiscountable
						int lHasSumCashDiscountable = 0;
						// Due dates, payment terms and the cash-discountable summary are refreshed
						// only for a positive cInvoice. Zero or negative amounts leave the
						// existing terms unchanged.
						decimal cSumInvoicedCashDiscountable = 0;
						gGetSumCashDiscountable(oClientInfo, lOpenItemID, ref lHasSumCashDiscountable, ref cSumInvoicedCashDiscountable);

						sSql = "UPDATE tdOpenItemsDebtMain SET "
							+ "DueDate=" + DataTools.gsDate2Sql(oOpenItem.dtDueDate)
							+ ",DueDateCashDiscount1=" + DataTools.gsDate2Sql(oOpenItem.dtDueDateCashDiscount1)
							+ ",DueDateCashDiscount2=" + DataTools.gsDate2Sql(oOpenItem.dtDueDateCashDiscount2)
							+ ",PaymentCondition=" + oOpenItem.lPaymentCondition
							+ ",CollectionType=" + DataTools.gsStr2Sql(oOpenItem.sCollectionType)
							+ ",PaymentTarget=" + oOpenItem.lPaymentTarget
							+ ",CashDiscountDuration1=" + oOpenItem.lCashDiscountDuration1
							+ ",CashDiscountDuration2=" + oOpenItem.lCashDiscountDuration2
							+ ",CashDiscountPercentage1=" + DataTypeFunctions.Str(oOpenItem.cCashDiscountPercentage1)
							+ ",CashDiscountPercentage2=" + DataTypeFunctions.Str(oOpenItem.cCashDiscountPercentage2)
							+ ",HasSumCashDiscountable=" + lHasSumCashDiscountable
							+ ",SumInvoicedCashDiscountable=" + DataTypeFunctions.Str(cSumInvoicedCashDiscountable);
						sSql = sSql + " WHERE OpenItemID=" + lOpenItemID.ToString();
						DataMethods2.glDBExecute(oClientInfo, sSql);
					}

					// Batch positions that reference this item are marked with OpenItemChanged=-1,
					// so positions built from the earlier balance are flagged as changed.
					DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatchPos", "OpenItemChanged=-1"
						, "OpenItemID=" + lOpenItemID.ToString());
					DataMethods2.glDBUpdate(oClientInfo, "tdPaymentDebtBatchPos", "OpenItemChanged=-1"
						, "OpenItemID=" + lOpenItemID.ToString());
					// The method commits only when it opened a transaction, which happens for a
					// nonzero amount. Otherwise the updates above ran without a transaction and
					// the result is true.
					if (bOrderOpen)
					{
						bCreated = oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
					}
					else bCreated = true;
				}

				return bCreated;
			}
			catch (Exception ex)
			{
				oClientInfo.LogSysEvent("Error in gbAddEditOpenItem: " + ex.Message);
				if (bOrderOpen) oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
				throw ex;
			}
		}

		/// <summary>With adding a new openitemsub to a existing openitemsmain, we need to add or increase saved informations
		/// in the openitemsain</summary>
		private static void gGetSumCashDiscountable(ClientInfo oClientInfo, int lOpenItemID
			, ref int lHasSumCashDiscountable, ref decimal cSumInvoicedCashDiscountable)
		{
			// Only invoice rows (Invoiced>0) are considered. If any of them has
			// HasSumCashDiscountable null or 0, the item reports 0 and 0. Otherwise the flag is -1
			// and the sum of SumInvoicedCashDiscountable over those rows is returned, with 0 as
			// the default. Example: flagged rows of 80 and 20 give -1 and 100. An item with no
			// invoice rows at all takes the second branch.
			string sWhere = $"OpenItemID=@OpenItemID AND Invoiced>0";
			QueryParams oParams = new QueryParams("OpenItemID", lOpenItemID);
			if (DataMethods.gbDBExistsPQ(oClientInfo, "OpenItemID", "tdOpenItemsDebtSub"
				, sWhere.gsClauseAnd("ISNULL(HasSumCashDiscountable,0)=0")
				, oParams, wfEnumDataSources.wfDataSourceData))
			{
				lHasSumCashDiscountable = 0;
				cSumInvoicedCashDiscountable = 0;
			}
			else
			{
				lHasSumCashDiscountable = -1;
				cSumInvoicedCashDiscountable = DataMethods.gcGetDBValuePQ(oClientInfo
					, "SUM(SumInvoicedCashDiscountable)"
					, "tdOpenItemsDebtSub", sWhere
					, oParams, 0, wfEnumDataSources.wfDataSourceData);
			}
		}

		/// <summary>
		/// function will be used only for FMS
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="lBookingID"></param>
		/// <param name="bDeleteMain"></param>
		/// <returns></returns>
		public static bool gbDeleteOpenItem(ClientInfo oClientInfo, int lBookingID, bool bDeleteMain
			, ref string sError)
		{
			// Delegates with booking source 0.
			return gbDeleteOpenItem(oClientInfo, lBookingID, bDeleteMain, ref sError, 0);
		}

		/// <summary>
		/// function will be used only for FMS
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="lBookingID"></param>
		/// <param name="bDeleteMain"></param>
		/// <returns></returns>
		public static bool gbDeleteOpenItem(ClientInfo oClientInfo, int lBookingID, bool bDeleteMain
			, ref string sError, int lBookingSource)
		{
			Recordset frs;
			Recordset rs;
			string sSql;

			bool bOrderOpen = false;
			bool bDeleted = false;
			bool bCompleted;
			string sOpenItemIDs = "";
			bool bExistsBatch;
			bool bNoDelete = false;

			try
			{
				//die openitems finden:
				sSql = "SELECT OpenItemID FROM tdOpenItemsDebtSub WHERE BookingID=" + lBookingID.ToString()
					+ " AND BookingSource=" + lBookingSource.ToString();

				// The booking's sub rows are read first and kept in frs, because they are deleted
				// before the loop that re-sums their headers. If there are none, no transaction is
				// opened and false is returned. One header can appear several times in frs; each
				// pass recomputes the same sums and appends its ID again.
				frs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
				if (frs.EOF) bNoDelete = true;
				else
				{

					oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
					bOrderOpen = true;

					DataMethods2.glDBDelete(oClientInfo, "tdOpenItemsDebtSub"
						, "BookingID=" + lBookingID.ToString()
						+ " AND BookingSource=" + lBookingSource.ToString());
					//now modify the mains:
					while (!frs.EOF)
					{
						int lOpenItemID = frs.get_Item("OpenItemID").lValue;
						sSql = "SELECT Sum(Invoiced) AS SumInvoiced, Sum(Payed) AS SumPayed, Sum(CashDiscount) AS SumCashDiscount, Sum(CashDiscountInternal) AS SumCashDiscountInternal, Sum(InvoicedInternal) AS SumInvoicedInternal, Sum(PayedInternal) AS SumPayedInternal, OpenItemID FROM tdOpenItemsDebtSub WHERE OpenItemID=" + lOpenItemID.ToString() + " GROUP BY OpenItemID";
						rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
						// With GROUP BY, the query returns no row once a header has no sub rows
						// left. In that case the header's sums are zeroed and it is marked
						// completed.
						if (!rs.EOF)
						{
							bCompleted = rs.get_Fields("SumInvoicedInternal").cValue == rs.get_Fields("SumPayedInternal").cValue || rs.get_Fields("SumInvoiced").cValue == rs.get_Fields("SumPayed").cValue + rs.get_Fields("SumCashDiscount").cValue;

							// SumCashDiscountable
							int lHasSumCashDiscountable = 0;
							decimal cSumInvoicedCashDiscountable = 0;
							gGetSumCashDiscountable(oClientInfo, lOpenItemID, ref lHasSumCashDiscountable, ref cSumInvoicedCashDiscountable);

							sSql = "UPDATE tdOpenItemsDebtMain SET SumInvoiced=" + DataTypeFunctions.Str(rs.get_Fields("SumInvoiced").cValue)
								+ ", SumPayed=" + DataTypeFunctions.Str(rs.get_Fields("SumPayed").cValue)
								+ ", SumCashDiscount=" + DataTypeFunctions.Str(rs.get_Fields("SumCashDiscount").cValue)
								+ ", SumCashDiscountInternal=" + DataTypeFunctions.Str(rs.get_Fields("SumCashDiscountInternal").cValue)
								+ ", SumInvoicedInternal=" + DataTypeFunctions.Str(rs.get_Fields("SumInvoicedInternal").cValue)
								+ ", SumPayedInternal=" + DataTypeFunctions.Str(rs.get_Fields("SumPayedInternal").cValue)
								+ ", Completed=" + DataTypeFunctions.glCInt(bCompleted)
								+ ", HasSumCashDiscountable=" + lHasSumCashDiscountable
								+ ", SumInvoicedCashDiscountable=" + DataTypeFunctions.Str(cSumInvoicedCashDiscountable)
								+ " WHERE OpenItemID=" + frs.get_Item("OpenItemID").lValue.ToString();
							DataMethods2.glDBExecute(oClientInfo, sSql);
						}
						else
						{
							sSql = "UPDATE tdOpenItemsDebtMain"
								+ " SET SumInvoiced=0, SumPayed=0, SumCashDiscount=0, SumCashDiscountInternal=0"
								+ ", SumInvoicedInternal=0, SumPayedInternal=0, Completed=-1, HasSumCashDiscountable=0, SumInvoicedCashDiscountable=0"
								+ " WHERE OpenItemID=" + frs.get_Item("OpenItemID").lValue.ToString();
							DataMethods2.glDBExecute(oClientInfo, sSql);
						}
						// set the booking id to zero, whne there were more than one openitem in one booking
						DataMethods2.glDBUpdate(oClientInfo, "tdOpenItemsDebtMain", "BookingID=0"
							, "BookingID=" + lBookingID.ToString()
							+ " AND BookingSource=" + lBookingSource.ToString()
							+ " AND OpenItemID=" + lOpenItemID.ToString()
							);

						// The header's BookingID was cleared just above only if it still pointed
						// at this booking, which lets gbAddEditOpenItem rebind it later. A debit
						// advice position that is already processed must stay, so it is only
						// flagged as changed. Items without one are collected in sOpenItemIDs for
						// the clean-up after the loop.
						bExistsBatch = DataMethods.gbDBExists(oClientInfo,
							"*", "tdDebitAdviceBatchPos",
							"ProcessFlag=" + (int)wfEnumDebitAdviceBatchProcessFlags.wfDebitAdviceBatchDone
							+ " AND OpenItemID=" + lOpenItemID, 
							wfEnumDataSources.wfDataSourceData);
						if (bExistsBatch)	// open item will be modifyied
							DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatchPos", "OpenItemChanged=-1"
								, "OpenItemID=" + lOpenItemID.ToString());
						else
							// will be deleted in tdDebitAdviceBatchPos, empty line won't work
						{
							// merke bereits verarbeitete Posten, die keine "Leeren" (Ausnahme: gelöschte Zahlungsvorschlagsposition)
							if (sOpenItemIDs.bIsNotNullOrEmpty()) sOpenItemIDs += ",";
							sOpenItemIDs += lOpenItemID.ToString();
						}
						frs.MoveNext();
					}

					// now delete the emptiy entries or mark them for deleting:	
					if (bDeleteMain && sOpenItemIDs.bIsNotNullOrEmpty())
						DataMethods2.glDBDelete(oClientInfo, "tdOpenItemsDebtMain"
							, "OpenItemID IN (" + sOpenItemIDs + ")"
							+ "AND NOT EXISTS(SELECT OpenItemID FROM tdOpenItemsDebtSub "
							+ " WHERE tdOpenItemsDebtSub.OpenItemID=tdOpenItemsDebtMain.OpenItemID)"
							);
					// The header delete just above removes collected headers only when bDeleteMain
					// is set and no sub rows remain for them, so headers still carrying other
					// bookings survive. This statement then removes the unprocessed debit advice
					// positions of every collected item, whether or not its header was deleted.
					if (sOpenItemIDs.bIsNotNullOrEmpty())
						DataMethods2.glDBDelete(oClientInfo, "tdDebitAdviceBatchPos", "ProcessFlag<>" + (int)wfEnumDebitAdviceBatchProcessFlags.wfDebitAdviceBatchDone
							+ " AND OpenItemID IN (" + sOpenItemIDs + ")");

					// The result is the outcome of the commit. The no-rows case also returns
					// false, so false does not separate "nothing found" from a failed commit.
					bDeleted = oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
				}

				return bDeleted;
			}
			catch (Exception ex)
			{
				oClientInfo.LogSysEvent("Error in gbDeleteOpenItem: " + ex.Message);
				if (bOrderOpen) oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
				throw ex;
			}
		}

		/// <summary>
		/// Reads up to ten form rows, with field names suffixed _R0 to _R9, from an XML string and
		/// posts each row as a payment inside one transaction. Each field is read in its own try
		/// block, so a missing node or an unparsable value leaves that field at its default instead
		/// of aborting the batch.
		/// </summary>
		public static bool gbAddPaymentsBatch(ClientInfo oClientInfo, string sXmlValues)
		{
			try
			{
				XmlDocument oValueXml = new XmlDocument();
				if (!oValueXml.loadXML(sXmlValues))
				{
					oClientInfo.LogSysEvent("gbAddPaymentsBatch: error parsing values: " + oValueXml.parseError.reason);
					return false;
				}
				oClientInfo.oDataConn.gbBeginTrans(oClientInfo);

				for (int i = 0; i <= 9; i++)
				{
					int lOpenItemID = 0;
					DateTime dtPaymentDate = DateTime.FromOADate(0);
					string sCurrUnit = "";
					decimal cPayment = 0;
					decimal cCashDiscount = 0;
					bool bCompleted = false;
					int lAccountID = 0;

					try
					{
						lOpenItemID = DataTypeFunctions.glCInt(oValueXml.documentElement.selectSingleNode("txtOpenItem_R" + i).text);
					}
					catch
					{
					}

					try
					{
						dtPaymentDate = DataTypeFunctions.gdtCDate(oValueXml.documentElement.selectSingleNode("txtPaymentDate_R" + i).text);
					}
					catch
					{
					}

					try
					{
						sCurrUnit = oValueXml.documentElement.selectSingleNode("cboCurrUnit_R" + i).text;
					}
					catch
					{
					}

					try
					{
						cPayment = Convert.ToDecimal(oValueXml.documentElement.selectSingleNode("txtPayment_R" + i).text);
					}
					catch
					{
					}

					try
					{
						cCashDiscount = Convert.ToDecimal(oValueXml.documentElement.selectSingleNode("txtCashDiscount_R" + i).text);
					}
					catch
					{
					}

					try
					{
						// Any checkbox text other than "0" counts as completed.
						bCompleted = (oValueXml.documentElement.selectSingleNode("chkCompleted_R" + i).text != "0");
					}
					catch
					{
					}

					try
					{
						lAccountID = DataTypeFunctions.glCInt(oValueXml.documentElement.selectSingleNode("txtAccountID_R" + i).text);
					}
					catch
					{
					}

					// A row is posted only if it has an item ID, a valid date, a currency and a
					// nonzero payment plus discount. If gbAddPaymentEx fails for a row with a
					// payment amount, the whole batch is rolled back. A failure on a discount-only
					// row is ignored and the loop continues.
					if (lOpenItemID != 0 && DataTypeFunctions.gbDate(dtPaymentDate) && sCurrUnit.bIsNotNullOrEmpty() && (cPayment + cCashDiscount) != 0)
						if (!gbAddPaymentEx(oClientInfo, lOpenItemID, dtPaymentDate, sCurrUnit
							, cPayment, cCashDiscount, bCompleted, lAccountID) && cPayment != 0)
						{
							oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
							return false;
						}
				}

				// All posted rows are committed together. Any exception is logged, rolled back and
				// rethrown as a wfAppException, which does not carry the inner message.
				return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
			}
			catch
			{
				oClientInfo.LogSysEvent("Error in gbAddPaymentsBatch");
				oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
				throw new wfAppException("Error in gbAddPaymentsBatch");
			}
		}

		/// <summary>
		/// Posts each OpenItem element of the XML as a payment within one transaction. The first
		/// invalid or failing entry rolls back every entry before it and returns false, leaving the
		/// messages in oClientInfo.oErrors.
		/// </summary>
		public static bool gbAddPaymentList(ClientInfo oClientInfo, string sXmlValues)
		{
			try
			{
				XmlDocument oValueXml = new XmlDocument();
				if (!oValueXml.loadXML(sXmlValues))
				{
					oClientInfo.LogSysEvent("gbAddPaymentsBatch: error parsing values: "
						+ oValueXml.parseError.reason);
					return false;
				}
				oClientInfo.oDataConn.gbBeginTrans(oClientInfo);

				foreach (XmlNode oNode in oValueXml.documentElement.selectNodes("OpenItem"))
				{
					// Values are read by element name with an empty default and converted by
					// DataTypeFunctions. Unlike gbAddPaymentsBatch, this method passes the
					// document number on to the payment row.
					int lOpenItemID = DataTypeFunctions.glCInt(oNode.gsGetXMLSubNodeText("OpenItemID", ""));
					DateTime dtPaymentDate = DataTypeFunctions.gdtCDate(oNode.gsGetXMLSubNodeText("PaymentDate", ""));
					string sCurrUnit = oNode.gsGetXMLSubNodeText("CurrUnit", "");
					decimal cPayment = DataTypeFunctions.gcCCur(oNode.gsGetXMLSubNodeText("PaymentAmount", ""));
					decimal cCashDiscount = DataTypeFunctions.gcCCur(oNode.gsGetXMLSubNodeText("CashDiscount", ""));
					bool bCompleted = DataTypeFunctions.gbCBool(oNode.gsGetXMLSubNodeText("Completed", ""));
					int lAccountID = DataTypeFunctions.glCInt(oNode.gsGetXMLSubNodeText("AccountID", ""));
					string sDocumentNumber = oNode.gsGetXMLSubNodeText("DocumentNumber", "");
					decimal cRemainAmount = DataTypeFunctions.gcCCur(oNode.gsGetXMLSubNodeText("RemainAmount", ""));
					// A remaining amount of 0 forces Completed, so the payment closes the item
					// even when the submitted flag was off.
					if (cRemainAmount == 0) bCompleted = true;

					bool bResult = false;
					// Checks run in this order: item ID, payment date, currency, then a payment
					// amount unless the entry closes the item. A failed check leaves bResult
					// false, which ends the whole list below.
					if (lOpenItemID == 0)
					{
						oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der OP-Informationen."));
					}
					else if (!DataTypeFunctions.gbDate(dtPaymentDate))
					{
						oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Zahldatum nicht angegeben oder falsch formatiert."));
					}
					else if (sCurrUnit.bIsNullOrEmpty())
					{
						oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler bei der Übermittlung der Währung."));
					}
					else if (!bCompleted && cPayment == 0)
					{
						oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie einen Zahlbetrag an."));
					}
					else
					{
						bResult = gbAddPaymentEx(oClientInfo, lOpenItemID, dtPaymentDate, sCurrUnit
							, cPayment, cCashDiscount, bCompleted, lAccountID, sDocumentNumber);
					}

					if (!bResult)
					{
						// The extra message names the document number and, when the item ID is
						// known, the item number read from the header, so the user can find the
						// entry that stopped the list.
						string sError = "(" + Dictionary.gsTranslate(oClientInfo, "Beleg") + " " + sDocumentNumber;
						if (lOpenItemID != 0)
							sError += ", " + Dictionary.gsTranslate(oClientInfo, "OP-Nr.") + " " + DataMethods.gsGetDBValue(oClientInfo
								, "OpenItemNr", "tdOpenItemsDebtMain", "OpenItemID=" + lOpenItemID
								, "", wfEnumDataSources.wfDataSourceData) + ")";
						sError += ")";
						oClientInfo.oErrors.bAdd(sError);
						oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
						return false;
					}

				}


				return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
			}
			catch
			{
				oClientInfo.LogSysEvent("Error in gbAddPaymentsBatch");
				oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
				throw new wfAppException("Error in gbAddPaymentsBatch");
			}
		}

		/// <summary>
		/// Shorthand for a payment without an account, passing lAccountID 0.
		/// </summary>
		public static bool gbAddPayment(ClientInfo oClientInfo, int lOpenItemID
			, DateTime dtPaymentDate, string sCurrUnitExternal
			, decimal cPaymentExternal, decimal cCashDiscountExternal, bool bCompleted)
		{
			return gbAddPaymentEx(oClientInfo, lOpenItemID
				, dtPaymentDate
				, sCurrUnitExternal, cPaymentExternal, cCashDiscountExternal, bCompleted, 0);
		}

		public static bool gbAddPaymentEx(ClientInfo oClientInfo, int lOpenItemID
			, DateTime dtPaymentDate, string sCurrUnitExternal
			, decimal cPaymentExternal, decimal cCashDiscountExternal, bool bCompleted, int lAccountID)
		{
			return gbAddPaymentEx(oClientInfo, lOpenItemID, dtPaymentDate, sCurrUnitExternal
				, cPaymentExternal, cCashDiscountExternal, bCompleted, lAccountID, "");
		}

		/// <summary>
		/// Passes discarded locals for the remaining-amount parameters and turns the FMS path off,
		/// so the branch that returns remaining amounts is never taken from here.
		/// </summary>
		public static bool gbAddPaymentEx(ClientInfo oClientInfo, int lOpenItemID
			, DateTime dtPaymentDate, string sCurrUnitExternal
			, decimal cPaymentExternal, decimal cCashDiscountExternal, bool bCompleted, int lAccountID
			, string sDocumentNumber)
		{
			decimal cRemain = 0;
			decimal cRemainInternal = 0;

			return gbAddPaymentEx(oClientInfo, lOpenItemID
				, dtPaymentDate, sCurrUnitExternal
				, cPaymentExternal, cCashDiscountExternal, bCompleted, lAccountID, sDocumentNumber
				, false, 0, 0
				, ref cRemain, ref cRemainInternal);
		}

		public static bool gbAddPaymentEx(ClientInfo oClientInfo, int lOpenItemID
			, DateTime dtPaymentDate, string sCurrUnitExternal
			, decimal cPaymentExternal, decimal cCashDiscountExternal, bool bCompleted, int lAccountID
			, string sDocumentNumber, bool bFMS, int lBookingID, int lBookingSource
			, ref decimal cRemain, ref decimal cRemainInternal)
		{
			// Books on the client's current booking date, taken from oClientProperties.
			return gbAddPaymentEx(oClientInfo, lOpenItemID
				, dtPaymentDate, sCurrUnitExternal
				, cPaymentExternal, cCashDiscountExternal, bCompleted, lAccountID, sDocumentNumber
				, bFMS, lBookingID, lBookingSource
				, ref cRemain, ref cRemainInternal
				, oClientInfo.oClientProperties.dtBookingDate);
		}

		public static bool gbAddPaymentEx(ClientInfo oClientInfo, int lOpenItemID
			, DateTime dtPaymentDate, string sCurrUnitExternal
			, decimal cPaymentExternal, decimal cCashDiscountExternal, bool bCompleted, int lAccountID
			, string sDocumentNumber, bool bFMS, int lBookingID, int lBookingSource
			, ref decimal cRemain, ref decimal cRemainInternal
			, DateTime dtBookingDate)
		{
			return gbAddPaymentEx(oClientInfo, lOpenItemID, dtPaymentDate, sCurrUnitExternal
				, cPaymentExternal, cCashDiscountExternal, bCompleted, lAccountID, sDocumentNumber
				, bFMS, lBookingID, lBookingSource
				, ref cRemain, ref cRemainInternal
				, dtBookingDate, 0, 0);
		}

		/// <summary>
		/// Adds bFixCurrAmount=false, so the home-currency amount is derived from the external
		/// amounts unless cPaymentInternalPos is given.
		/// </summary>
		public static bool gbAddPaymentEx(ClientInfo oClientInfo, int lOpenItemID
			, DateTime dtPaymentDate, string sCurrUnitExternal
			, decimal cPaymentExternal, decimal cCashDiscountExternal, bool bCompleted, int lAccountID
			, string sDocumentNumber, bool bFMS, int lBookingID, int lBookingSource
			, ref decimal cRemain, ref decimal cRemainInternal
			, DateTime dtBookingDate, decimal cPaymentInternalPos, decimal cCashDiscountInternalPos)
		{
			return gbAddPaymentEx(oClientInfo, lOpenItemID, dtPaymentDate, sCurrUnitExternal
				, cPaymentExternal, cCashDiscountExternal, bCompleted, lAccountID, sDocumentNumber
				, bFMS, lBookingID, lBookingSource
				, ref cRemain, ref cRemainInternal
				, dtBookingDate, cPaymentInternalPos, cCashDiscountInternalPos, false);
		}

		/// <summary>
		/// Core payment posting. It converts the payment into home currency and into the item's
		/// currency, then inserts one sub row and, where needed, a rate correction row. It re-sums
		/// the header, records a transfer item, updates the customer's payment behaviour and batch
		/// flags, raises AddPaymentDebt inside the transaction and commits. With bFMS and
		/// bCompleted, it also writes off the remaining balance and returns it through cRemain and
		/// cRemainInternal.
		/// </summary>
		public static bool gbAddPaymentEx(ClientInfo oClientInfo, int lOpenItemID
			, DateTime dtPaymentDate, string sCurrUnitExternal
			, decimal cPaymentExternal, decimal cCashDiscountExternal, bool bCompleted, int lAccountID
			, string sDocumentNumber, bool bFMS, int lBookingID, int lBookingSource
			, ref decimal cRemain, ref decimal cRemainInternal
			, DateTime dtBookingDate, decimal cPaymentInternalPos, decimal cCashDiscountInternalPos
			, bool bFixCurrAmount)
		{
			Recordset rs;
			string sSql;
			string sCurrUnit;
			string sPeriodCurrUnit;
			int lOpenItemSubID;
			decimal cPayment;
			decimal cCashDiscount = 0;

			bool bOrderOpen = false;
			string sError = "";

			// we must handle only empty values without complete values, don't check Discounts
			if (cPaymentExternal + cCashDiscount == 0 && cPaymentInternalPos == 0)
			{
				// With no external payment and no internal amount, a call that does not complete
				// the item returns false. A completing call sets Completed directly, without a
				// transaction, and returns true. The exception is bFMS, which continues so the
				// remaining balance can be booked.
				if (!bCompleted) return false;
				else
				{
					DataMethods2.glDBUpdate(oClientInfo, "tdOpenItemsDebtMain", "Completed="
						+ DataTypeFunctions.glCInt(bCompleted)
						, "OpenItemID=" + lOpenItemID.ToString());
					// for FMS the completed must be passed over and the remaininamount will be booked
					// to generate payments
					if (!bFMS) return true;

				}
			}

			decimal cPaymentInternal;
			decimal cCashDiscountInternal;

			try
			{
				// The item currency comes from the header. The home currency is that of the period
				// containing dtBookingDate, not the payment date.
				sCurrUnit = DataMethods.gsGetDBValue(oClientInfo, "CurrUnit", "tdOpenItemsDebtMain"
					, "OpenItemID=" + lOpenItemID.ToString(), "", wfEnumDataSources.wfDataSourceData);
				// home currency:
				sPeriodCurrUnit = Currencies.gsCurrUnitInternal(oClientInfo, Period.glDate2Period(oClientInfo, dtBookingDate));

				// convert the external data
				if (sCurrUnitExternal == sPeriodCurrUnit)
				{
					// Apart from the fixed-amount case of the last branch, cPaymentInternal
					// includes the cash discount, while Payed below holds the payment alone.
					// Example in home currency: payment 95 and discount 5 give cPaymentInternal
					// 100 and cCashDiscountInternal 5. A given cPaymentInternalPos is used instead
					// of converting, with cCashDiscountInternalPos added to it.
					if (bFixCurrAmount) cPaymentInternal = cPaymentInternalPos + cCashDiscountExternal;
					else cPaymentInternal = cPaymentExternal + cCashDiscountExternal;
					cCashDiscountInternal = cCashDiscountExternal;
				}
				else if (cPaymentInternalPos != 0)
				{
					cCashDiscountInternal = cCashDiscountInternalPos;
					cPaymentInternal = cPaymentInternalPos + cCashDiscountInternalPos;
				}
				else
				{
					if (bFixCurrAmount) cPaymentInternal = cPaymentInternalPos;
					else cPaymentInternal = Currencies.gcCurrConvert(oClientInfo, cPaymentExternal + cCashDiscountExternal
						, dtBookingDate, sCurrUnitExternal, 0, sPeriodCurrUnit, 0, true);
					cCashDiscountInternal = Currencies.gcCurrConvert(oClientInfo, cCashDiscountExternal
						, dtBookingDate, sCurrUnitExternal, 0, sPeriodCurrUnit, 0, true);
				}

				//convert the openitem currency
				if (sCurrUnitExternal == sCurrUnit)
				{
					// Amounts in the item's currency come from one of three sources. They are
					// taken unchanged when the payment is already in that currency. They are taken
					// from the internal position amounts when the item is kept in home currency
					// and those amounts were given. Otherwise they are converted at the rate of
					// the booking date.
					cPayment = cPaymentExternal;
					cCashDiscount = cCashDiscountExternal;
				}
				else if (sCurrUnit == sPeriodCurrUnit && cPaymentInternalPos != 0)
				{
					cPayment = cPaymentInternalPos;
					cCashDiscount = cCashDiscountInternalPos;
				}
				else
				{
					cPayment = Currencies.gcCurrConvert(oClientInfo, cPaymentExternal
						, dtBookingDate, sCurrUnitExternal, 0, sCurrUnit, 0, true);
					cCashDiscount = Currencies.gcCurrConvert(oClientInfo, cCashDiscountExternal
						, dtBookingDate, sCurrUnitExternal, 0, sCurrUnit, 0, true);
				}

				// This sub ID is the row that the FMS branch later updates, and it is the ID
				// passed to the transfer item and to the event.
				lOpenItemSubID = RecordID.glGetNextRecordID(oClientInfo, "tdOpenItemsDebtSub");

				sSql = "INSERT INTO tdOpenItemsDebtSub (OpenItemSubID, OpenItemID, BookingID, BookingSource, DocumentDate, BookingDate, Payed, CashDiscount, PayedInternal, CashDiscountInternal, CurrUnitExternal, PayedExternal, CashDiscountExternal, AccountID, DocumentNr) VALUES ("

					+ lOpenItemSubID.ToString() +
					", " + lOpenItemID.ToString() +
					", " + lBookingID.ToString() +
					", " + lBookingSource.ToString() +
					", " + DataTools.gsDate2Sql(dtPaymentDate) +
					", " + DataTools.gsDate2Sql(dtBookingDate) +
					", " + DataTypeFunctions.Str(cPayment) +
					", " + DataTypeFunctions.Str(cCashDiscount) +
					", " + DataTypeFunctions.Str(cPaymentInternal) +
					", " + DataTypeFunctions.Str(cCashDiscountInternal) +
					", " + DataTools.gsStr2Sql(sCurrUnitExternal) +
					", " + DataTypeFunctions.Str(cPaymentExternal + cCashDiscountExternal) +
					", " + DataTypeFunctions.Str(cCashDiscountExternal) +
					", " + lAccountID.ToString() +
					", " + DataTools.gsStr2Sql(sDocumentNumber) +
					")";

				// The transaction starts only here, after the lookups and conversions. Anything
				// thrown earlier is logged and rethrown without a rollback, because bOrderOpen is
				// still false.
				oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
				bOrderOpen = true;
				DataMethods2.glDBExecute(oClientInfo, sSql);

				// if the OpenItem has another currency than the payment we have to register a new OpenItemSub
				// entry:
				// for FMS, cPaymentInternalPos > 0, cPaymentExternal=0
				bool bFixCurrAmount1 = false;
				// For a fixed posting that has only an internal amount and no external payment,
				// the rate correction below is skipped.
				if (bFixCurrAmount && cPaymentExternal == 0 && cPaymentInternal != 0) bFixCurrAmount1 = true;

				// Payment in the item's own foreign currency. The payment plus discount is valued
				// at the item's rate, derived from its header sums, and the booking-rate value
				// cPaymentInternal is subtracted. The difference goes into a W-Korr. row as
				// InvoicedInternal. Example: if the item rate turns 100 into 90 while the booking
				// rate gave 95, the row carries −5.
				if (sCurrUnitExternal != sPeriodCurrUnit && sCurrUnit == sCurrUnitExternal
					&& !bFixCurrAmount1)
				{
					string sDocumentNrIntern;
					decimal cInvoicedInternalOfOrder;
					double dCurrRateOfOpenItem;
					int lOpenItemSubIDCancel;
					sDocumentNrIntern = sDocumentNumber + " (" + Dictionary.gsTranslate(oClientInfo, "W-Korr.") + ")";
					sDocumentNrIntern = StringFunctions.Left(sDocumentNrIntern, 50);
					//sypeicher in WAE:
					rs = DataMethods.grsGetDBRecordset(oClientInfo
						, "InitialDate,SumInvoiced,SumInvoicedInternal"
						, "tdOpenItemsDebtMain", "OpenItemID=" + lOpenItemID
						, "", "", wfEnumDataSources.wfDataSourceData);
					if (!rs.EOF)
					{
						cInvoicedInternalOfOrder = 0;
						if (rs.get_Item("SumInvoiced").cValue != 0)
						{
							dCurrRateOfOpenItem = Currencies.gdCalcCurrRate(oClientInfo, dtBookingDate, sCurrUnit
								, rs.get_Item("SumInvoiced").cValue, rs.get_Item("SumInvoicedInternal").cValue);
							cInvoicedInternalOfOrder = Currencies.gcCurrConvert(oClientInfo, 
								(cPaymentExternal + cCashDiscountExternal)
								, dtBookingDate, sCurrUnitExternal
								, dCurrRateOfOpenItem, "", 0, true);
							cInvoicedInternalOfOrder -= cPaymentInternal;
						}
						if (cInvoicedInternalOfOrder != 0)
						{
							lOpenItemSubIDCancel = RecordID.glGetNextRecordID(oClientInfo, "tdOpenItemsDebtSub");
							sSql = "INSERT INTO tdOpenItemsDebtSub (OpenItemSubID, OpenItemID, BookingID, BookingSource, DocumentDate, BookingDate, Payed, CashDiscount, PayedInternal, CurrUnitExternal, PayedExternal, AccountID, DocumentNr) VALUES ("
								+ lOpenItemSubIDCancel.ToString()
								+ "," + lOpenItemID.ToString()
								+ "," + lBookingID.ToString()
								+ "," + lBookingSource.ToString()
								+ "," + DataTools.gsDate2Sql(dtPaymentDate)
								+ "," + DataTools.gsDate2Sql(dtBookingDate)
								+ ",0,0"
								+ "," + DataTypeFunctions.Str(cInvoicedInternalOfOrder)
								+ "," + DataTools.gsStr2Sql(sCurrUnitExternal)
								+ ",0"
								+ "," + 0.ToString()
								+ "," + DataTools.gsStr2Sql(sDocumentNrIntern)
								+ ")";
							DataMethods2.glDBExecute(oClientInfo, sSql);

						}
					}
				}

				// Summenspeicherung:
				sSql = "SELECT Sum(Payed) AS SumPayed, Sum(CashDiscount) AS SumCashDiscount"
					+ ", Sum(CashDiscountInternal) AS SumCashDiscountInternal"
					+ ",Sum(PayedInternal) AS SumPayedInternal,SUM(InvoicedInternal) AS SumInvoicedInternal, SUM(Invoiced) AS SumInvoiced"
					+ " FROM tdOpenItemsDebtSub WHERE OpenItemID=" + lOpenItemID.ToString();
				// The re-sum runs after the inserts, so it already includes this payment and any
				// correction row.
				rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

				// FMS completion. The open remainder (invoiced minus paid minus discount, this
				// payment included) is written off by setting Invoiced to its negative on the new
				// payment row, with cRemainInternal converted at the payment date. Because rs was
				// read before that update, the header update subtracts cRemain explicitly.
				// Example: invoiced 100 and paid 97: cRemain is 3, the row gets −3, and
				// SumInvoiced 97 matches SumPayed.
				if (bCompleted && bFMS)
				{
					decimal cCancellingInternal = 0;
					cRemain = rs.get_Item("SumInvoiced").cValue
						- rs.get_Item("SumPayed").cValue
						- rs.get_Item("SumCashDiscount").cValue;
					cRemainInternal = Currencies.gcCurrConvert(oClientInfo, cRemain, dtPaymentDate, sCurrUnit, 0, "", 0, true);
					DataMethods2.glDBUpdate(oClientInfo, "tdOpenItemsDebtSub"
						, "Invoiced=" + DataTypeFunctions.Str(-cRemain) + " ,InvoicedInternal=" + DataTypeFunctions.Str(-cRemainInternal)
						, "OpenItemSubID=" + lOpenItemSubID.ToString());
					// When the payment is in the item's foreign currency, the remainder is valued
					// again at the item's rate. The difference cCancellingInternal goes into a
					// W-Korr. row and is added back into SumInvoicedInternal, so the header still
					// equals the sum of its sub rows.
					if (sCurrUnitExternal != sPeriodCurrUnit && sCurrUnit == sCurrUnitExternal
						&& !bFixCurrAmount1)
					{
						string sDocumentNrIntern;
						double dCurrRateOfOpenItem;
						int lOpenItemSubIDCancel;
						sDocumentNrIntern = sDocumentNumber + " (" + Dictionary.gsTranslate(oClientInfo, "W-Korr.") + ")";
						sDocumentNrIntern = StringFunctions.Left(sDocumentNrIntern, 50);
						Recordset rsCurr = DataMethods.grsGetDBRecordset(oClientInfo
							, "InitialDate,SumInvoiced,SumInvoicedInternal"
							, "tdOpenItemsDebtMain", "OpenItemID=" + lOpenItemID
							, "", "", wfEnumDataSources.wfDataSourceData);
						if (!rsCurr.EOF)
						{
							cCancellingInternal = 0;
							if (rs.get_Item("SumInvoiced").cValue != 0)
							{
								dCurrRateOfOpenItem = Currencies.gdCalcCurrRate(oClientInfo, dtBookingDate, sCurrUnit
									, rsCurr.get_Item("SumInvoiced").cValue, rsCurr.get_Item("SumInvoicedInternal").cValue);
								cCancellingInternal = Currencies.gcCurrConvert(oClientInfo, cRemain
									, dtBookingDate, sCurrUnitExternal
									, dCurrRateOfOpenItem, "", 0, true);
								cCancellingInternal = cRemainInternal - cCancellingInternal;
							}
							if (cCancellingInternal != 0)
							{
								lOpenItemSubIDCancel = RecordID.glGetNextRecordID(oClientInfo, "tdOpenItemsDebtSub");
								sSql = "INSERT INTO tdOpenItemsDebtSub (OpenItemSubID, OpenItemID, BookingID, BookingSource, DocumentDate, BookingDate"
								+ ", Payed, CashDiscount, InvoicedInternal, CurrUnitExternal, InvoicedExternal, AccountID, DocumentNr) VALUES ("
									+ lOpenItemSubIDCancel.ToString()
									+ "," + lOpenItemID.ToString()
									+ "," + lBookingID.ToString()
									+ "," + lBookingSource.ToString()
									+ "," + DataTools.gsDate2Sql(dtPaymentDate)
									+ "," + DataTools.gsDate2Sql(dtBookingDate)
									+ ",0,0"
									+ "," + DataTypeFunctions.Str(cCancellingInternal)
									+ "," + DataTools.gsStr2Sql(sCurrUnitExternal)
									+ ",0"
									+ "," + 0.ToString()
									+ "," + DataTools.gsStr2Sql(sDocumentNrIntern)
									+ ")";
								DataMethods2.glDBExecute(oClientInfo, sSql);

							}
						}
					}

					// SumInvoiced and SumInvoicedInternal come from sums read before the write-off
					// and correction rows were changed, so they are adjusted here by −cRemain and
					// by −cRemainInternal+cCancellingInternal.
					sSql = "UPDATE tdOpenItemsDebtMain SET SumPayed=" + DataTypeFunctions.Str(rs.get_Item("SumPayed").cValue)
						+ ", SumCashDiscount=" + DataTypeFunctions.Str(rs.get_Item("SumCashDiscount").cValue)
						+ ", SumCashDiscountInternal=" + DataTypeFunctions.Str(rs.get_Item("SumCashDiscountInternal").cValue)
						+ ", SumPayedInternal=" + DataTypeFunctions.Str(rs.get_Item("SumPayedInternal").cValue)
						+ ", SumInvoiced=" + DataTypeFunctions.Str(rs.get_Item("SumInvoiced").cValue - cRemain)
						+ ", SumInvoicedInternal=" + DataTypeFunctions.Str(rs.get_Item("SumInvoicedInternal").cValue
						- cRemainInternal + cCancellingInternal)
						+ ", Completed=-1 WHERE OpenItemID=" + lOpenItemID.ToString();
					DataMethods2.glDBExecute(oClientInfo, sSql);
				}
				else
				{
					// Here Completed is switched on when payments plus discount reach the invoiced
					// sum, and a caller's bCompleted=true is kept either way. Only the payment and
					// discount sums and Completed are written back.
					if (rs.get_Item("SumPayed").cValue
						+ rs.get_Item("SumCashDiscount").cValue == rs.get_Item("SumInvoiced").cValue) bCompleted = true;

					sSql = "UPDATE tdOpenItemsDebtMain SET SumPayed=" + DataTypeFunctions.Str(rs.get_Fields("SumPayed").cValue)
						+ ", SumCashDiscount=" + DataTypeFunctions.Str(rs.get_Fields("SumCashDiscount").cValue)
						+ ", SumCashDiscountInternal=" + DataTypeFunctions.Str(rs.get_Fields("SumCashDiscountInternal").cValue)
						+ ", SumPayedInternal=" + DataTypeFunctions.Str(rs.get_Fields("SumPayedInternal").cValue)
						+ ", Completed=" + DataTypeFunctions.glCInt(bCompleted)
						+ " WHERE OpenItemID=" + lOpenItemID.ToString();
					DataMethods2.glDBExecute(oClientInfo, sSql);
				}

				// FMS postings are not queued for transfer accounting here. Other postings
				// register the new sub row as a transfer item.
				if (!bFMS)
					TransferAccounting.AccTransfer.gbAddTransferItem(oClientInfo, (int)wfEnumDataTables.wfDebtOpenItemsCombineSub, lOpenItemSubID);

				// updates bei der änderung des OP noetig:
				mUpdateCustomer(oClientInfo, lOpenItemID, dtPaymentDate);
				DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatchPos", "OpenItemChanged=-1"
					, "OpenItemID=" + lOpenItemID.ToString());
				DataMethods2.glDBUpdate(oClientInfo, "tdPaymentDebtBatchPos", "OpenItemChanged=-1"
					, "OpenItemID=" + lOpenItemID.ToString());

				// The event object carries the posted values in both currencies. AddPaymentDebt
				// handlers run before commit, and a handler error rolls the payment back and
				// returns false.
				DynamicObject oResult = new DynamicObject();
				oResult.set_Prop("OpenItemID", lOpenItemID);
				oResult.set_Prop("OpenItemSubID", lOpenItemSubID);
				oResult.set_Prop("PaymentDate", dtPaymentDate);
				oResult.set_Prop("CurrUnitExternal", sCurrUnitExternal);
				oResult.set_Prop("PaymentExternal", cPaymentExternal);
				oResult.set_Prop("CashDiscountExternal", cCashDiscountExternal);
				oResult.set_Prop("PaymentInternal", cPaymentInternal);
				oResult.set_Prop("CashDiscountInternal", cCashDiscountInternal);
				oResult.set_Prop("Completed", bCompleted);
				oResult.set_Prop("AccountID", lAccountID);
				oResult.set_Prop("DocumentNumber", sDocumentNumber);
				//ohne Kommit:
				if (!SysEvents.gbRaiseAfterEventObject(oClientInfo, "OpenItemAccounting",
					"AddPaymentDebt", "", oResult, ref sError))
				{
					oClientInfo.LogSysEvent("Error in gbAddPayment Sysevent: " + sError);
					oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
					return false;
				}

				bool bRet;
				if (bOrderOpen)
				{
					bRet = oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
				}
				else bRet = true;

				//signal event OpenItemDebtRemain if an OpenItem is not volkommensaldiert and there was NO notaccountable
				int lVATNotDue = DataMethods.glGetDBValue(oClientInfo, "VATNotDue", "tdOpenItemsDebtMain"
					, "OpenItemID=" + lOpenItemID, 0, wfEnumDataSources.wfDataSourceData);
				// Prepayment items raise the OpenItemDebtRemain workflow event after the commit.
				// The event carries customer, customer group, representative and, when the item
				// comes from a sales order, the order's user and an entity reference to that
				// order.
				if (lVATNotDue == (int)wfEnumArvOpenItemsDebtVATNotDue.Prepayment)
				{
					//first collect some workflow-needed information:
					int lCustomerID = 0;
					int lRepresentativeID = 0;
					string sUserName = "";
					int lSalesOrderID = 0;
					Recordset rsCustomer = DataMethods.grsGetDBRecordset(oClientInfo,
						"CustomerID, RepresentativeID, BookingSource, BookingID, ReminderLevel", "tdOpenItemsDebtMain",
						"OpenItemID=" + lOpenItemID, "", "", wfEnumDataSources.wfDataSourceData);
					if (!rsCustomer.EOF)
					{
						lCustomerID = rsCustomer.get_Item("CustomerID").lValue;
						lRepresentativeID = rsCustomer.get_Item("RepresentativeID").lValue;
						// The order is resolved from the header's booking source and booking ID. A
						// result of 0 finds no user, leaving the empty default, and sets no entity
						// reference.
						lSalesOrderID = mlGetInitialSalesOrderID(oClientInfo, rsCustomer.get_Item("BookingSource").lValue
							, rsCustomer.get_Item("BookingID").lValue);
						sUserName = DataMethods.gsGetDBValue(oClientInfo, "UserName", "tdSalesOrders",
							"OrderID=" + lSalesOrderID, "", wfEnumDataSources.wfDataSourceData);
					}
					string sCustomerGroup = DataMethods.gsGetDBValue(oClientInfo,
						"CustomerGroup", "tdCustomers", "CustomerID=" + lCustomerID,
						"", wfEnumDataSources.wfDataSourceData);

					oResult.set_Prop("CustomerID", lCustomerID);
					oResult.set_Prop("CustomerGroup", sCustomerGroup);
					oResult.set_Prop("RepresentativeID", lRepresentativeID);
					oResult.set_Prop("UserName", sUserName);
					if (lSalesOrderID != 0)
					{
						oResult.set_Prop("EntityName", "SalesOrders");
						oResult.set_Prop("RecordID", lSalesOrderID);
					}

					WorkflowEvents.gbRaiseWorkflowEvent(oClientInfo
						, (int) wfEnumWorkflowEvents.wfEventEntityOpenItemDebtRemain, oResult);
				}

				return bRet;
			}
			catch (Exception ex)
			{
				oClientInfo.LogSysEvent("Error in gbAddPaymentEx: " + ex.Message);
				if (bOrderOpen) oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
				throw ex;
			}
		}

		/// <summary>
		/// Moves the open remainder of the source item onto the target item as a pair of
		/// CombineDebt sub rows that name each other's item in BookingID. Both items must belong to
		/// the same customer and use the same currency, and prepayment items are refused.
		/// Validation errors go to oClientInfo.oErrors and return false before any transaction
		/// starts.
		/// </summary>
		public static bool gbCombineOpenItems(ClientInfo oClientInfo, int lTargetID, int lSourceID)
		{
			Recordset rsTarget;
			Recordset rsSource;
			string sSql = "CustomerID, CurrUnit, OpenItemNr, VATNotDue"
				;
			rsTarget = DataMethods.grsGetDBRecordset(oClientInfo, sSql, "tdOpenItemsDebtMain"
				, "OpenItemID=" + lTargetID, "", "", wfEnumDataSources.wfDataSourceData);
			sSql = "CustomerID, CurrUnit, OpenItemNr, VATNotDue,SumPayed"
				+ ", SumInvoiced, SumCashDiscount, SumPayedInternal, SumInvoicedInternal, SumCashDiscountInternal"
				+ ", Completed";
			rsSource = DataMethods.grsGetDBRecordset(oClientInfo, sSql, "tdOpenItemsDebtMain"
				, "OpenItemID=" + lSourceID, "", "", wfEnumDataSources.wfDataSourceData);
			if (rsSource.EOF || rsTarget.EOF)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der OP-Informationen."));
				return false;
			}
			if (rsSource.get_Item("CustomerID").lValue != rsTarget.get_Item("CustomerID").lValue)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Es können nur Offene Posten des gleichen Kunden"
					+ " zusammengefasst werden."));
				return false;
			}
			if (rsSource.get_Item("CurrUnit").sValue != rsTarget.get_Item("CurrUnit").sValue)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Es können nur Offene Posten mit der"
					+ " gleichen Währung zusammengefasst werden."));
				return false;
			}
			if (rsSource.get_Item("VATNotDue").lValue == (int)wfEnumArvOpenItemsDebtVATNotDue.Prepayment
				|| rsTarget.get_Item("VATNotDue").lValue == (int)wfEnumArvOpenItemsDebtVATNotDue.Prepayment)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Offene Posten aus Anzahlungsrechnungen"
					+ " können nicht zusammengefasst werden."));
				return false;
			}

			//127 bisher wurde nicht unterschieden, ob noch das remain von der Quelle (Source) ermittelt werden musste
			decimal cRemain;
			decimal cRemainInternal;
			// A completed source contributes nothing, so both rows are written with 0. Otherwise
			// the remainder is invoiced minus paid minus discount, computed separately in the
			// item's currency and in home currency. Example: invoiced 500 and paid 200 leave 300.
			if (rsSource.get_Item("Completed").bValue)
			{
				cRemain = 0;
				cRemainInternal = 0;
			}
			else
			{
				cRemain = rsSource.get_Item("SumInvoiced").cValue
					- rsSource.get_Item("SumPayed").cValue
					- rsSource.get_Item("SumCashDiscount").cValue;
				cRemainInternal = rsSource.get_Item("SumInvoicedInternal").cValue
					- rsSource.get_Item("SumPayedInternal").cValue
					- rsSource.get_Item("SumCashDiscountInternal").cValue;
				//AbschlussStatusZiel wird nicht ueberprueft
			}


			//bei Erfolg: *Sub hinzufuegen und SumPayed ermitteln, bei 0 markieren
			int lSubSourceID;
			int lSubTargetID;
			string sDocumentNrSource;
			string sDocumentNrTarget;
			string sCurrUnit = rsSource.get_Item("CurrUnit").sValue;
			DateTime dtBookingDate = oClientInfo.oClientProperties.dtBookingDate;

			oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
			// The transaction begins after validation. Document texts are a translated prefix plus
			// the other item's number, cut to 50 characters.
			sDocumentNrTarget = Dictionary.gsTranslate(oClientInfo, "Umbuchung nach") + " " + rsTarget.get_Item("OpenItemNr").sValue ;
			sDocumentNrTarget = StringFunctions.Left(sDocumentNrTarget, 50);

			// The first row goes on the source item: Payed is the remainder and BookingID is the
			// target item, which settles the source (300 paid brings 200 up to 500 of 500). Both
			// date columns get the client's booking date.
			lSubSourceID = RecordID.glGetNextRecordID(oClientInfo, "tdOpenItemsDebtSub");
			//ZIEL
			sSql = "INSERT INTO tdOpenItemsDebtSub (OpenItemSubID, OpenItemID, BookingID, BookingSource, DocumentDate, BookingDate, Payed, PayedInternal, CurrUnitExternal, PayedExternal, DocumentNr) VALUES (@OpenItemSubID, @OpenItemID, @BookingID, @BookingSource, @BookingDate, @BookingDate, @Amount, @AmountInternal, @CurrUnit, @Amount, @DocumentNr)";
			QueryParams oParams = new QueryParams();
			oParams.AddParamInt("OpenItemSubID", lSubSourceID);
			oParams.AddParamInt("OpenItemID", lSourceID);
			oParams.AddParamInt("BookingID", lTargetID);
			oParams.AddParamInt("BookingSource", (int)wfEnumBookingSources.wfBookingSourceCombineDebt);
			oParams.AddParamDate("BookingDate", dtBookingDate);
			oParams.AddParamCurr("Amount", cRemain);
			oParams.AddParamCurr("AmountInternal", cRemainInternal);
			oParams.AddParamString("CurrUnit", sCurrUnit);
			oParams.AddParamString("DocumentNr", sDocumentNrTarget);
			DataMethods2.glDBExecutePQ(oClientInfo,  sSql, oParams);

			//Quelle:
			sDocumentNrSource = Dictionary.gsTranslate(oClientInfo, "Umbuchung von") + " " + rsSource.get_Item("OpenItemNr").sValue ;
			sDocumentNrSource = StringFunctions.Left(sDocumentNrSource, 50);

			lSubTargetID = RecordID.glGetNextRecordID(oClientInfo, "tdOpenItemsDebtSub");

			// The second row goes on the target item with the negative remainder and BookingID set
			// to the source item, raising the target's open balance by the same amount. The
			// statement and parameter object are reused; booking source, date and currency are not
			// set again.
			oParams.AddParamInt("OpenItemSubID", lSubTargetID);
			oParams.AddParamInt("OpenItemID", lTargetID);
			oParams.AddParamInt("BookingID", lSourceID);
			oParams.AddParamCurr("Amount", -cRemain);
			oParams.AddParamCurr("AmountInternal", -cRemainInternal);
			oParams.AddParamString("DocumentNr", sDocumentNrSource);
			DataMethods2.glDBExecutePQ(oClientInfo, sSql, oParams);


			sSql = "SELECT Sum(Payed) AS SumPayed, Sum(CashDiscount) AS SumCashDiscount"
				+ ", Sum(CashDiscountInternal) AS SumCashDiscountInternal"
				+ ",Sum(PayedInternal) AS SumPayedInternal, SUM(InvoicedInternal) AS SumInvoicedInternal"
				+ ", SUM(Invoiced) AS SumInvoiced"
				+ " FROM tdOpenItemsDebtSub WHERE OpenItemID=" + lSourceID.ToString();
			// Both headers are re-summed from their sub rows, and Completed is recalculated from
			// the item-currency sums. A missing sum row rolls back the whole combine.
			rsSource = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

			if (rsSource.EOF)
			{
				oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);	//******** Rollback
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Abschließen des Ursprungs-OP."));
				return false;
			}

			bool bCompleted = rsSource.get_Item("SumPayed").cValue + rsSource.get_Item("SumCashDiscount").cValue == rsSource.get_Item("SumInvoiced").cValue;
			sSql = "UPDATE tdOpenItemsDebtMain SET SumPayed=" + DataTypeFunctions.Str(rsSource.get_Fields("SumPayed").cValue)
				+ ",SumCashDiscount=" + DataTypeFunctions.Str(rsSource.get_Fields("SumCashDiscount").cValue)
				+ ",SumCashDiscountInternal=" + DataTypeFunctions.Str(rsSource.get_Fields("SumCashDiscountInternal").cValue)
				+ ",SumPayedInternal=" + DataTypeFunctions.Str(rsSource.get_Fields("SumPayedInternal").cValue)
				+ ",SumInvoiced=" + DataTypeFunctions.Str(rsSource.get_Fields("SumInvoiced").cValue)
				+ ",SumInvoicedInternal=" + DataTypeFunctions.Str(rsSource.get_Fields("SumInvoicedInternal").cValue)
				+ ",Completed=" + DataTypeFunctions.glCInt(bCompleted)
				+ " WHERE OpenItemID=" + lSourceID.ToString();
			DataMethods2.glDBExecute(oClientInfo, sSql);

			sSql = "SELECT Sum(Payed) AS SumPayed, Sum(CashDiscount) AS SumCashDiscount"
				+ ", Sum(CashDiscountInternal) AS SumCashDiscountInternal"
				+ ",Sum(PayedInternal) AS SumPayedInternal, SUM(InvoicedInternal) AS SumInvoicedInternal"
				+ ", SUM(Invoiced) AS SumInvoiced"
				+ " FROM tdOpenItemsDebtSub WHERE OpenItemID=" + lTargetID.ToString();
			rsTarget = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

			if (rsTarget.EOF)
			{
				oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);			//******** Rollback
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Abschließen des Ziel-OP."));
				return false;
			}

			bCompleted = rsTarget.get_Item("SumPayed").cValue + rsTarget.get_Item("SumCashDiscount").cValue == rsTarget.get_Item("SumInvoiced").cValue;
			sSql = "UPDATE tdOpenItemsDebtMain SET SumInvoiced=" + DataTypeFunctions.Str(rsTarget.get_Fields("SumInvoiced").cValue)
				+ ",SumCashDiscount=" + DataTypeFunctions.Str(rsTarget.get_Fields("SumCashDiscount").cValue)
				+ ",SumCashDiscountInternal=" + DataTypeFunctions.Str(rsTarget.get_Fields("SumCashDiscountInternal").cValue)
				+ ",SumInvoicedInternal=" + DataTypeFunctions.Str(rsTarget.get_Fields("SumInvoicedInternal").cValue)
				+ ",SumPayed=" + DataTypeFunctions.Str(rsTarget.get_Fields("SumPayed").cValue)
				+ ",SumPayedInternal=" + DataTypeFunctions.Str(rsTarget.get_Fields("SumPayedInternal").cValue)
				+ ",Completed=" + DataTypeFunctions.glCInt(bCompleted)
				+ " WHERE OpenItemID=" + lTargetID.ToString();
			DataMethods2.glDBExecute(oClientInfo, sSql);

			// With the FMS edition and an item not kept in home currency, a settled target can
			// still have an internal remainder caused by differing rates. That remainder is booked
			// as a rate gain or loss through FMS, then removed from the target row's
			// InvoicedInternal and from the header's SumInvoicedInternal. If the FMS booking
			// fails, everything is rolled back.
			if (bCompleted && Editions.gbCheckDBEditions(oClientInfo, "FMS"))
			{
				// aufg. Zahlung in anderer Währung, dan muss die Rate in der Weah verändert werden:
				decimal cCancellingInternal = rsTarget.get_Item("SumInvoicedInternal").cValue
					- rsTarget.get_Item("SumPayedInternal").cValue
					- rsTarget.get_Item("SumCashDiscountInternal").cValue;
				if (StringFunctions.LCase(sCurrUnit) != StringFunctions.LCase(Currencies.gsCurrUnitInternal(oClientInfo, -1))
					&& cCancellingInternal != 0)
				{
					bool bBookWinLoss = TransferAccounting.FMS.OpenItemBooking.gbBookOpenItemCombineDebtCurrRateWinLoss(oClientInfo, lTargetID, lSubTargetID);
					if (!bBookWinLoss)
					{
						oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
						oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Verbuchen der Kursdifferenz."));
						return false;
					}
					sSql = " UPDATE tdOpenItemsDebtSub SET InvoicedInternal=InvoicedInternal - "
						+ cCancellingInternal.gs2Sql() + " WHERE OpenItemSubID=" + lSubTargetID.ToString();
					DataMethods2.glDBExecute(oClientInfo, sSql);
					sSql = " UPDATE tdOpenItemsDebtMain SET SumInvoicedInternal=SumInvoicedInternal - "
						+ cCancellingInternal.gs2Sql() + " WHERE OpenItemID=" + lTargetID.ToString();
					DataMethods2.glDBExecute(oClientInfo, sSql);
				}
			}

			DynamicObject oResult = new DynamicObject();
			oResult.set_Prop("TargetID", lTargetID);
			oResult.set_Prop("SourceID", lSourceID);
			oResult.set_Prop("SubTargetID", lSubTargetID);
			oResult.set_Prop("SubSourceID", lSubSourceID);
			//ohne Kommit:
			SysEvents.gbRaiseAfterEventObject(oClientInfo, "OpenItemAccountingDebt",
				"CombineOpenItems", "", oResult);
			// When a handler cancels, the transaction is rolled back and the handler's Result is
			// returned.
			if (oResult.get_bProp("Cancel", false))
			{
				oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
				return oResult.get_bProp("Result", false);
			}

			// Batch positions are flagged for the target item only.
			DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatchPos", "OpenItemChanged=-1"
				, "OpenItemID=" + lTargetID.ToString());
			DataMethods2.glDBUpdate(oClientInfo, "tdPaymentDebtBatchPos", "OpenItemChanged=-1"
				, "OpenItemID=" + lTargetID.ToString());

			oClientInfo.oDataConn.gbCommitTrans(oClientInfo);	//*********** Commit
			return true;
		}

		/// <summary>
		/// Undoes one combine, starting from either of its two rows. The counterpart is searched on
		/// the item named in BookingID, with that row pointing back to this item, the same booking
		/// date and the negated external difference. Both rows and the FMS rate booking are
		/// deleted, and both headers are re-summed, in one transaction.
		/// </summary>
		public static bool gbDeleteCombine(ClientInfo oClientInfo, int lOpenItemSubID)
		{
			int lOpenItemID;
			int lBookingID;
			int lOpenItemSubIDTarget;
			string sSql;

			int lSubID = lOpenItemSubID;
			if (lSubID == 0)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler bei der Übergabe der zu löschenden Buchung."));
				return false;
			}

			Recordset rs;
			rs = DataMethods.grsGetDBRecordset(oClientInfo, "OpenItemID,BookingID,BookingSource,BookingDate,InvoicedExternal,PayedExternal", "tdOpenItemsDebtSub", "OpenItemSubID=" + lSubID, "", "", wfEnumDataSources.wfDataSourceData);
			if (rs.EOF)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der zu löschenden Buchung."));
				return false;
			}
			if (!(rs.get_Item("BookingSource").lValue == (int)wfEnumBookingSources.wfBookingSourceCombineDebt))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Diese Buchung wurde nicht durch eine Op-Verrechnung erstellt."));
				return false;
			}

			lOpenItemID = rs.get_Item("OpenItemID").lValue;
			lBookingID = rs.get_Item("BookingID").lValue;

			// Example: a row with PayedExternal 300 and InvoicedExternal 0 gives 300 − 0 = 300.
			// The counterpart with PayedExternal −300 and InvoicedExternal 0 gives 0 − (−300) =
			// 300, so it matches.
			lOpenItemSubIDTarget = DataMethods.glGetDBValue(oClientInfo, "OpenItemSubID", "tdOpenItemsDebtSub"
				, "OpenItemID=" + lBookingID
					+ " AND BookingSource=" + (int)wfEnumBookingSources.wfBookingSourceCombineDebt
					+ " AND BookingID=" + lOpenItemID
					+ " AND BookingDate=" + rs.get_Item("BookingDate").dtValue.gs2Sql()
					+ " AND (InvoicedExternal-PayedExternal)="
					+ (rs.get_Item("PayedExternal").cValue -
						rs.get_Item("InvoicedExternal").cValue).gs2Sql(), 0, wfEnumDataSources.wfDataSourceData);
			if (lOpenItemSubIDTarget == 0)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln der Gegenbuchung."));
				return false;
			}

			oClientInfo.oDataConn.gbBeginTrans(oClientInfo);

			// The FMS rate booking is removed first; if that fails, nothing is deleted.
			if (!TransferAccounting.FMS.OpenItemBooking.gbDeleteOpenItemCombineDebtCurrRateWinLoss(oClientInfo, lSubID, lOpenItemSubIDTarget))
			{
				oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);	//******** Rollback
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Löschen der zugehörigen Kursdifferenzbuchung."));
				return false;
			}

			DataMethods2.glDBDelete(oClientInfo, "tdOpenItemsDebtSub", "OpenItemSubID=" + lSubID);
			DataMethods2.glDBDelete(oClientInfo, "tdOpenItemsDebtSub", "OpenItemSubID=" + lOpenItemSubIDTarget);
			//anpassungen am *main:
			//lOpenItemID:
			sSql = "SELECT Sum(Payed) AS SumPayed, Sum(CashDiscount) AS SumCashDiscount, Sum(CashDiscountInternal) AS SumCashDiscountInternal,Sum(PayedInternal) AS SumPayedInternal, SUM(InvoicedInternal) AS SumInvoicedInternal, SUM(Invoiced) AS SumInvoiced FROM tdOpenItemsDebtSub WHERE OpenItemID=" + lOpenItemID;
			rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

			if (rs.EOF)
			{
				oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);		//******** Rollback
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Abschließen des Ursprungs-OP."));
				return false;
			}

			bool bCompleted = rs.get_Item("SumPayed").cValue + rs.get_Item("SumCashDiscount").cValue == rs.get_Item("SumInvoiced").cValue;
			sSql = "UPDATE tdOpenItemsDebtMain SET SumPayed=" + DataTypeFunctions.Str(rs.get_Fields("SumPayed").cValue)
				+ ",SumCashDiscount=" + DataTypeFunctions.Str(rs.get_Fields("SumCashDiscount").cValue)
				+ ",SumCashDiscountInternal=" + DataTypeFunctions.Str(rs.get_Fields("SumCashDiscountInternal").cValue)
				+ ",SumPayedInternal=" + DataTypeFunctions.Str(rs.get_Fields("SumPayedInternal").cValue)
				+ ",SumInvoiced=" + DataTypeFunctions.Str(rs.get_Fields("SumInvoiced").cValue)
				+ ",SumInvoicedInternal=" + DataTypeFunctions.Str(rs.get_Fields("SumInvoicedInternal").cValue)
				+ ",Completed=" + DataTypeFunctions.glCInt(bCompleted)
				+ " WHERE OpenItemID=" + lOpenItemID;
			DataMethods2.glDBExecute(oClientInfo, sSql);
			//lBookingID:
			sSql = "SELECT Sum(Payed) AS SumPayed, Sum(CashDiscount) AS SumCashDiscount, Sum(CashDiscountInternal) AS SumCashDiscountInternal,Sum(PayedInternal) AS SumPayedInternal, SUM(InvoicedInternal) AS SumInvoicedInternal, SUM(Invoiced) AS SumInvoiced FROM tdOpenItemsDebtSub WHERE OpenItemID=" + lBookingID;

			rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

			if (rs.EOF)
			{
				oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);		//******** Rollback
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Abschließen des Ziel-OP."));
				return false;
			}

			bCompleted = rs.get_Item("SumPayed").cValue + rs.get_Item("SumCashDiscount").cValue == rs.get_Item("SumInvoiced").cValue;
			sSql = "UPDATE tdOpenItemsDebtMain SET SumInvoiced=" + DataTypeFunctions.Str(rs.get_Fields("SumInvoiced").cValue)
				+ ",SumCashDiscount=" + DataTypeFunctions.Str(rs.get_Fields("SumCashDiscount").cValue)
				+ ",SumCashDiscountInternal=" + DataTypeFunctions.Str(rs.get_Fields("SumCashDiscountInternal").cValue)
				+ ",SumInvoicedInternal=" + DataTypeFunctions.Str(rs.get_Fields("SumInvoicedInternal").cValue)
				+ ",SumPayed=" + DataTypeFunctions.Str(rs.get_Fields("SumPayed").cValue)
				+ ",SumPayedInternal=" + DataTypeFunctions.Str(rs.get_Fields("SumPayedInternal").cValue)
				+ ",Completed=" + DataTypeFunctions.glCInt(bCompleted)
				+ " WHERE OpenItemID=" + lBookingID;
			DataMethods2.glDBExecute(oClientInfo, sSql);
			// Batch positions of both items are flagged, whereas gbCombineOpenItems flags only the
			// target.
			DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatchPos", "OpenItemChanged=-1"
				, "OpenItemID=" + lOpenItemID.ToString());
			DataMethods2.glDBUpdate(oClientInfo, "tdPaymentDebtBatchPos", "OpenItemChanged=-1"
				, "OpenItemID=" + lOpenItemID.ToString());
			DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatchPos", "OpenItemChanged=-1"
				, "OpenItemID=" + lBookingID.ToString());
			DataMethods2.glDBUpdate(oClientInfo, "tdPaymentDebtBatchPos", "OpenItemChanged=-1"
				, "OpenItemID=" + lBookingID.ToString());
			oClientInfo.oDataConn.gbCommitTrans(oClientInfo);		//******** Commit
			return true;
		}

		/// <summary>
		/// Settles an item with a Clean sub row booked against the item itself. A cPayment of 0
		/// writes off the whole remainder in both currencies. Any other value is taken as the
		/// amount in the item's currency and converted to home currency at the client's booking
		/// date.
		/// </summary>
		public static bool gbCleanOpenItem(ClientInfo oClientInfo, int lOpenItemID, decimal cPayment)
		{
			Recordset rs;
			int lOpenItemSubID;
			decimal cRemain;
			decimal cRemainInternal;

			string sSql = "CustomerID, CurrUnit, OpenItemNr, VATNotDue"
				+ ",SumPayed"
				+ ", SumInvoiced, SumCashDiscount, SumPayedInternal, SumInvoicedInternal, SumCashDiscountInternal"
				+ ", Completed";
			rs = DataMethods.grsGetDBRecordset(oClientInfo, sSql, "tdOpenItemsDebtMain"
				, "OpenItemID=" + lOpenItemID, "", "", wfEnumDataSources.wfDataSourceData);
			if (rs.EOF)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der OP-Informationen."));
				return false;
			}

			string sCurrUnit = rs.get_Item("CurrUnit").sValue;
			DateTime dtBookingDate = oClientInfo.oClientProperties.dtBookingDate;
			if (cPayment == 0)
			{
				cRemain = rs.get_Item("SumInvoiced").cValue
					- rs.get_Item("SumPayed").cValue
					- rs.get_Item("SumCashDiscount").cValue;
				cRemainInternal = rs.get_Item("SumInvoicedInternal").cValue
					- rs.get_Item("SumPayedInternal").cValue
					- rs.get_Item("SumCashDiscountInternal").cValue;
			}
			else
			{
				cRemain = cPayment;
				cRemainInternal = Currencies.gcCurrConvert(oClientInfo, cRemain, dtBookingDate, sCurrUnit, 0, "", 0, true);
			}

			// With nothing left to clear, the item is just marked completed, without a transaction
			// or a sub row.
			if (cRemain == 0 && cRemainInternal == 0)
			{
				DataMethods2.glDBUpdate(oClientInfo, "tdOpenItemsDebtMain", "Completed=-1"
					, "OpenItemID=" + lOpenItemID.ToString());

				return true;
			}

			oClientInfo.oDataConn.gbBeginTrans(oClientInfo);

			string sDocumentNrIntern = Dictionary.gsTranslate(oClientInfo, "Zahlung") + " "
				+ rs.get_Item("OpenItemNr").sValue;
			sDocumentNrIntern = StringFunctions.Left(sDocumentNrIntern, 50);
			lOpenItemSubID = RecordID.glGetNextRecordID(oClientInfo, "tdOpenItemsDebtSub");
			// Clean rows use the item's own ID as BookingID and the Clean booking source, which
			// gbDeleteClean checks before removing one. Payed, PayedInternal and PayedExternal
			// carry the cleared amount, and CashDiscount is 0.
			sSql = "INSERT INTO tdOpenItemsDebtSub (OpenItemSubID, OpenItemID, BookingID, BookingSource, DocumentDate, BookingDate, Payed, CashDiscount, PayedInternal, CurrUnitExternal, PayedExternal, DocumentNr) VALUES ("
					+ lOpenItemSubID.ToString()
					+ ", " + lOpenItemID.ToString()
					+ ", " + lOpenItemID.ToString()
					+ ", " + (int)wfEnumBookingSources.wfBookingSourceClean
					+ ", " + DataTools.gsDate2Sql(dtBookingDate)
					+ ", " + DataTools.gsDate2Sql(dtBookingDate)
					+ ", " + DataTypeFunctions.Str(cRemain)
					+ ", 0"
					+ ", " + DataTypeFunctions.Str(cRemainInternal)
					+ ", " + DataTools.gsStr2Sql(sCurrUnit)
					+ ", " + DataTypeFunctions.Str(cRemain)
					+ ", " + DataTools.gsStr2Sql(sDocumentNrIntern)
					+ ")";
			DataMethods2.glDBExecute(oClientInfo, sSql);

			sSql = "SELECT Sum(Payed) AS SumPayed, Sum(CashDiscount) AS SumCashDiscount, Sum(CashDiscountInternal) AS SumCashDiscountInternal,Sum(PayedInternal) AS SumPayedInternal"
					+ ",SUM(InvoicedInternal) AS SumInvoicedInternal, SUM(Invoiced) AS SumInvoiced"
					+ " FROM tdOpenItemsDebtSub WHERE OpenItemID=" + lOpenItemID.ToString();
			rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

			if (rs.EOF)
			{
				oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);		//******** Rollback
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Abschließen des OP."));
				return false;
			}

			// Only the payment sums and Completed are written back. With a partial cPayment the
			// item stays open unless it now balances. Example: invoiced 100, paid 60 and cPayment
			// 40 give 100 paid and Completed.
			bool bCompleted = rs.get_Item("SumPayed").cValue + rs.get_Item("SumCashDiscount").cValue
				== rs.get_Item("SumInvoiced").cValue;
			sSql = "UPDATE tdOpenItemsDebtMain SET SumPayed=" + DataTypeFunctions.Str(rs.get_Fields("SumPayed").cValue)
				+ ",SumCashDiscount=" + DataTypeFunctions.Str(rs.get_Fields("SumCashDiscount").cValue)
				+ ",SumCashDiscountInternal=" + DataTypeFunctions.Str(rs.get_Fields("SumCashDiscountInternal").cValue)
				+ ",SumPayedInternal=" + DataTypeFunctions.Str(rs.get_Fields("SumPayedInternal").cValue)
				+ ",Completed=" + DataTypeFunctions.glCInt(bCompleted)
				+ " WHERE OpenItemID=" + lOpenItemID.ToString();
			DataMethods2.glDBExecute(oClientInfo, sSql);
			DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatchPos", "OpenItemChanged=-1", "OpenItemID=" + lOpenItemID.ToString());
			DataMethods2.glDBUpdate(oClientInfo, "tdPaymentDebtBatchPos", "OpenItemChanged=-1", "OpenItemID=" + lOpenItemID.ToString());

			oClientInfo.oDataConn.gbCommitTrans(oClientInfo);		//******** Commit
			return true;
		}

		/// <summary>
		/// Removes one Clean row after checking its booking source, then re-sums its header within
		/// a transaction. Rows of any other type are refused with a message in oErrors.
		/// </summary>
		public static bool gbDeleteClean(ClientInfo oClientInfo, int lOpenItemSubID)
		{
			int lOpenItemID;
			string sSql;

			int lSubID = lOpenItemSubID;
			if (lSubID == 0)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler bei der Übergabe der zu löschenden Buchung."));
				return false;
			}

			Recordset rs;
			rs = DataMethods.grsGetDBRecordset(oClientInfo, "OpenItemID,BookingID,BookingSource,BookingDate,InvoicedExternal,PayedExternal", "tdOpenItemsDebtSub", "OpenItemSubID=" + lSubID, "", "", wfEnumDataSources.wfDataSourceData);
			if (rs.EOF)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der zu löschenden Buchung."));
				return false;
			}
			if (!(rs.get_Item("BookingSource").lValue == (int)wfEnumBookingSources.wfBookingSourceClean))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Diese Buchung wurde nicht durch eine Op-Bereinigung erstellt."));
				return false;
			}

			lOpenItemID = rs.get_Item("OpenItemID").lValue;
			oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
			DataMethods2.glDBDelete(oClientInfo, "tdOpenItemsDebtSub", "OpenItemSubID=" + lSubID);

			sSql = "SELECT Sum(Payed) AS SumPayed, Sum(CashDiscount) AS SumCashDiscount, Sum(CashDiscountInternal) AS SumCashDiscountInternal,Sum(PayedInternal) AS SumPayedInternal, SUM(InvoicedInternal) AS SumInvoicedInternal, SUM(Invoiced) AS SumInvoiced FROM tdOpenItemsDebtSub WHERE OpenItemID=" + lOpenItemID;
			rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

			if (rs.EOF)
			{
				oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);		//******** Rollback
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Abschließen des OP."));
				return false;
			}

			bool bCompleted = rs.get_Item("SumPayed").cValue + rs.get_Item("SumCashDiscount").cValue == rs.get_Item("SumInvoiced").cValue;
			sSql = "UPDATE tdOpenItemsDebtMain SET SumPayed=" + DataTypeFunctions.Str(rs.get_Fields("SumPayed").cValue)
				+ ",SumCashDiscount=" + DataTypeFunctions.Str(rs.get_Fields("SumCashDiscount").cValue)
				+ ",SumCashDiscountInternal=" + DataTypeFunctions.Str(rs.get_Fields("SumCashDiscountInternal").cValue)
				+ ",SumPayedInternal=" + DataTypeFunctions.Str(rs.get_Fields("SumPayedInternal").cValue)
				+ ",SumInvoiced=" + DataTypeFunctions.Str(rs.get_Fields("SumInvoiced").cValue)
				+ ",SumInvoicedInternal=" + DataTypeFunctions.Str(rs.get_Fields("SumInvoicedInternal").cValue)
				+ ",Completed=" + DataTypeFunctions.glCInt(bCompleted)
				+ " WHERE OpenItemID=" + lOpenItemID;
			DataMethods2.glDBExecute(oClientInfo, sSql);
			DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatchPos", "OpenItemChanged=-1"
				, "OpenItemID=" + lOpenItemID.ToString());
			DataMethods2.glDBUpdate(oClientInfo, "tdPaymentDebtBatchPos", "OpenItemChanged=-1"
				, "OpenItemID=" + lOpenItemID.ToString());
			oClientInfo.oDataConn.gbCommitTrans(oClientInfo);		//******** Commit
			return true;
		}

		/// <summary>Ermittlung des PaymentBehavior</summary>
		/// <param name="oClientInfo"></param>
		/// <param name="lOpenItemID"></param>
		private static void mUpdateCustomer(ClientInfo oClientInfo, int lOpenItemID, DateTime dtPaymentDate)
		{
			// Picks one code for this payment. It is "A" if paid by the second or else the first
			// cash-discount date, "B" if paid by the net due date, and "0" if no reminder level is
			// set. Otherwise it is the reminder level number when a higher level with the same
			// condition exists, or "!". Dates that fail gbDate are skipped.
			string sBehaviorString = "";
			Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "CustomerID, DueDate, DueDateCashDiscount2, DueDateCashDiscount1, ReminderLevel"
				, "tdOpenItemsDebtMain", "OpenItemID=" + lOpenItemID, "", "", wfEnumDataSources.wfDataSourceData);
			if (rs.EOF) return;

			// ermitteln des PaymentBehavior

			// 0: wurde am Stichtag A (bis zum 2. Tag) bezahlt. (Zahlt immer innerhalb der Skontofrist)
			if (DataTypeFunctions.gbDate(rs.get_Item("DueDateCashDiscount2").dtValue))
			{
				if (dtPaymentDate <= rs.get_Item("DueDateCashDiscount2").dtValue) sBehaviorString = "A";
			}

			// 1: wurde am Stichtag A (bis zum 2. Tag) bezahlt. ( Zahlt in der Regel innerhalb der Skontofrist)
			if (sBehaviorString.bIsNullOrEmpty() && DataTypeFunctions.gbDate(rs.get_Item("DueDateCashDiscount1").dtValue))
			{
				if (dtPaymentDate <= rs.get_Item("DueDateCashDiscount1").dtValue) sBehaviorString = "A";
			}

			// 2: wurde am Stichtag B (bis zum Endtermin netto) bezahlt. ( Zahlt Innerhalb des Zahlungsziels)
			if (sBehaviorString.bIsNullOrEmpty() && DataTypeFunctions.gbDate(rs.get_Item("DueDate").dtValue))
			{
				if (dtPaymentDate <= rs.get_Item("DueDate").dtValue) sBehaviorString = "B";
			}

			// 3: wurde in Mahnstufe 0 bezahlt (ist sofort innerhalb der Fälligkeit bezahlt worden, hat aber eine Mahnstufe aufgelaufen)
			if (sBehaviorString.bIsNullOrEmpty() && rs.get_Item("ReminderLevel").lValue == 0) sBehaviorString = "0";

			// 4 - 9: wurde in Mahnstufe ... bezahlt 
			if (sBehaviorString.bIsNullOrEmpty())
			{
				// wir holen die wenigste aufsummierte Mahnstufe (bis zur aktuellen Mahnstufe), welche größer als 0 ist
				int lLevel = DataMethods.glGetDBValue(oClientInfo, "LevelNumber", "tdReminderLevels"
					, "LevelID=" + rs.get_Item("ReminderLevel").lValue, 0, wfEnumDataSources.wfDataSourceData);
				int lCondition = DataMethods.glGetDBValue(oClientInfo, "ReminderCondition", "tdReminderLevels"
					, "LevelID=" + rs.get_Item("ReminderLevel").lValue, 0, wfEnumDataSources.wfDataSourceData);

				// lLevel is the LevelNumber of the item's reminder level and lCondition is its
				// ReminderCondition. The number is appended only if a higher level with the same
				// condition exists; otherwise "!" marks a payment at the highest level of that
				// condition.
				string sWhere = "LevelNumber>" + lLevel + " AND ReminderCondition=" + lCondition;
				if (DataMethods.gbDBExists(oClientInfo, "LevelNumber", "tdReminderLevels", sWhere, wfEnumDataSources.wfDataSourceData))
					sBehaviorString = DataTypeFunctions.gsCStr(lLevel);
				else
				{
					// 100: wurde in Mahnstufe ungleich 0 bezahlt (und hat auch eine aufgelaufen). Nach Stufe 9 kommt keine Meldung mehr hier.
					sBehaviorString = "!";
				}
			}

			string sBehavior = DataMethods.gsGetDBValue(oClientInfo, "PaymentBehavior", "tdCustomers"
				, "CustomerID=" + rs.get_Item("CustomerID").lValue, "", wfEnumDataSources.wfDataSourceData);
			// The customer keeps a rolling history of codes: the new code is appended and only the
			// rightmost ten characters are stored. Example: "AAAAAAAAAB" plus "A" becomes
			// "AAAAAAAABA".
			sBehavior = StringFunctions.Right(sBehavior + sBehaviorString, 10);

			DataMethods2.glDBUpdate(oClientInfo, "tdCustomers"
			, "PaymentBehavior=" + DataTools.gsStr2Sql(sBehavior)
			, "CustomerID=" + rs.get_Item("CustomerID").lValue);
		}

		#region getSalesOrder
		private static int mlGetInitialSalesOrderID(ClientInfo oClientInfo, OpenItem oOpenItem)
		{
			return mlGetInitialSalesOrderID(oClientInfo, oOpenItem.lBookingSource, oOpenItem.lBookingID);
		}

		/// <summary>
		/// Resolves the sales order behind a booking. A sales-order booking is its own order. A
		/// booking-session position returns its referenced record when the reference entity is
		/// sales orders. Anything else gives 0.
		/// </summary>
		private static int mlGetInitialSalesOrderID(ClientInfo oClientInfo, int lBookingSource, int lBookingID)
		{
			if (lBookingSource == (int)wfEnumBookingSources.wfBookingSourceSalesOrder)
			{
				return lBookingID;
			}
			else if (lBookingSource == (int)wfEnumBookingSources.wfBookingSourceBookingSession)
			{
				// rsPos[0] is ReferenceEntityID and rsPos[1] is ReferenceRecordID, following the
				// order of the field list.
				FastRecordset rsPos = DataMethods.gfrsGetFastRecordset(oClientInfo
					, "ReferenceEntityID,ReferenceRecordID", "tdBookingSessionPos", "PosID=" + lBookingID
					, "", "", wfEnumDataSources.wfDataSourceData);
				if (!rsPos.EOF) {
					if (rsPos[0].lValue == (int)wfEnumArticleEntityTypes.wfDBArticleEntitySalesOrders)
						return rsPos[1].lValue;
				}
			}

			return 0;
		}
		#endregion
	}
}
