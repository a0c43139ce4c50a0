/*
 * Turns a saved sales order into accounting records and removes them again when the order is
 * deleted or reset. Creation first registers the order for transfer to financial accounting, then,
 * depending on database editions, events and settings, writes one debtor open item per order
 * payment. It can also book an immediate payment against the first open item and close older
 * orders tied to the same main positions. Deletion and reset undo the transfer entry, and deletion
 * also removes the immediate payment and the order's open items. Every method returns false on
 * failure, with details in the client's error list or the order's Message property.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using Extensions = dorrador.Sys.Data.Extensions;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.OpenItems.Accounting;

namespace dorrador.BusinessTasks.Sales.Orders
{
	public class SalesOrderFinancials
	{
		#region Creation
		/// <summary>
		/// Returns true when the order type has no financials or when settings stop before open
		/// items are written. Returns false at the first failing transfer, delete or open-item
		/// write; anything already written stays in place. With bEditBooking set, the order's
		/// existing open items are deleted first and the new ones go through the edit path.
		/// </summary>
		public static bool gbAddSalesOrderFinancials(ClientInfo oClientInfo, SalesOrder oSalesOrder, 
													 bool bEditBooking, SalesOrderType oType = null)
		{
			string sMessageError = "";
			OpenItem oOpenItem;
			int lPaymentIndex, lParentID, lPaymentAccount, lOpenItemID, lReferenceOrder;
			bool bOK;
			int lTaxKey = 0;
			decimal cMaxTaxBase, cPaySkonto, cOuterPaySkonto;
			string sReferenceInfo = "";

			//Steuerschlüssel mit der höchsten Steuerbasis suchen, dieser wird in OI verwendet
			cMaxTaxBase = -999999;
			// Each open item gets the tax key with the largest tax base. With taxes of base 100
			// (key 1) and 300 (key 2), key 2 is used. With no taxes, the key stays 0.
			foreach (SalesOrderTax oTax in oSalesOrder.Taxes)
			{
				if (oTax.cTaxBase > cMaxTaxBase)
				{
					lTaxKey = oTax.lTaxKey;
					cMaxTaxBase = oTax.cTaxBase;
				}
			}


			#region Setup
			// A caller that has already loaded the type can pass it in to skip this lookup.
			if (oType == null)
			{
				oType = new SalesOrderType();
				if (!oType.gbInit(oClientInfo, oSalesOrder.oMember.get_lProp("OrderType")))
					return false;
			}
			#endregion

			if (oType.lFincancials == (int)SalesOrderType.enFinancials.noFinancials)
				return true; //No financial settings for this order type
			
			//Fibu-Übergabe geht auch ohne Kundenrechung (einfache Bestellung/Lieferung), definiert im Auftragstyp Fibu-Übergabe
			if (Sys.Permissions.Editions.gbCheckDBEditions(oClientInfo, "WWS1,KFM"))
			{
				// Clearing the errors here means the count check after the transfer only sees
				// errors raised by this transfer.
				oClientInfo.oErrors.bClear();
                var oLogData = new DynamicObject();
                oLogData.set_Prop("LogDate", oSalesOrder.oMember.get_dtProp("BookingDate"));
                oLogData.set_Prop("Order", oSalesOrder);
                // Handlers may replace LogDate, since the transfer reads the date back from
                // oLogData and not from the order.
                dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "AddTransferAccountingItem",
                    "", oLogData);                                                                                            

				if (!BusinessTasks.OpenItems.TransferAccounting.AccTransfer.gbAddTransferItem(oClientInfo, (int)SalesOrderType.enLogSource.SalesOrder, 
					oSalesOrder.lOrderID, oLogData.get_dtProp("LogDate"),
					oSalesOrder.oMember.get_lProp("DivisionNr")))
				{
                    // A failed transfer is reported on the order's Message property, after any
                    // earlier text.
                    oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") +
                            Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler bei Fibu-Übergabe:") +
                            StringFunctions.vbCrLf() + oClientInfo.oErrors.sErrText() + StringFunctions.vbCrLf());
					return false;
				}

				// The transfer succeeded but left errors, so they are appended to Message and
				// processing goes on.
				if (oClientInfo.oErrors.lCount() > 0)
                    oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") +
                            Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler bei Fibu-Übergabe:") +
                            StringFunctions.vbCrLf() + oClientInfo.oErrors.sErrText() + StringFunctions.vbCrLf());

			}

			bool bForceOpenItems = false;
			DynamicObject oData = new DynamicObject();
			oData.set_Prop("Order", oSalesOrder);
			oData.set_Prop("Type", oType);
			dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "AddFinancials_ForceOpenItems",
				"", oData);
			// A handler can force open items, or can set Return to end the whole method with its
			// own Result.
			bForceOpenItems = oData.get_bProp("ForceOpenItems", false);
			if (oData.get_bProp("Return", false))
				return oData.get_bProp("Result", false);
			//Fibu-Fincancials ohne OI?
			if (Sys.Permissions.Editions.gbCheckDBEditions(oClientInfo, "FMS,KFM2") && !bForceOpenItems)
			{
				// Without forced open items, these editions stop here when the division's
				// application setting is Financials.
				int lAutoTransfer = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings",
					"Setting='Application' AND DivisionNr=" + oSalesOrder.oMember.get_lProp("DivisionNr"));
				if (lAutoTransfer == (int)BusinessTasks.OpenItems.TransferAccounting.AccTransfer.enTransferAccountingApplication.Financials)
					return true;

				bool bOpenItemWithoutTransferAccountingTransfer = DataMethods.gbGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings",
					"Setting='CreateOpenItemsWithoutFMSTransfer' AND DivisionNr=" + oSalesOrder.oMember.get_lProp("DivisionNr"), false, PublicEnums.wfEnumDataSources.wfDataSourceData);
				// Open items are only written for these editions if the division explicitly allows
				// them without a transfer.
				if (!bOpenItemWithoutTransferAccountingTransfer)
					return true;
			}

			// Read again here, the general property adds to the value the event returned above.
			// From this point either of them can force open items.
			bForceOpenItems = bForceOpenItems || Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_ForceOpenItems", false,0,0);
            //Fincancials nur für KFM
			if ((Sys.Permissions.Editions.gbCheckDBEditions(oClientInfo, "KFM,WWS16"))|bForceOpenItems)
			{
				#region delete existing payments
				// Removes the open items already booked for this order ID so that the loop below
				// can re-create them.
				if (bEditBooking)
				{
					if (!OIDebtAccounting.gbDeleteOpenItem(oClientInfo, oSalesOrder.lOrderID, true, ref sMessageError))
					{
						if (Extensions.bIsNotNullOrEmpty(sMessageError))
							oClientInfo.oErrors.bAdd((int)dorrador.Sys.Errors.enBasicErrors.ErrorLongDescription, sMessageError, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
						return false;
					}
				}
				#endregion

				// Counts the payments written so far; it is used to make each open item number
				// unique.
				lPaymentIndex = 0;
				//add new payments

                foreach (SalesOrderPayment oPayment in oSalesOrder.Payments)
				{
					// Each payment of the order becomes one open item, numbered after the order by
					// default.
					oOpenItem = new OpenItem();
					oOpenItem.sOpenItemNr = oSalesOrder.oMember.get_sProp("OrderNumber");
					oOpenItem.lBookingID = oSalesOrder.lOrderID;
					oOpenItem.dtBookingDate = oSalesOrder.oMember.get_dtProp("BookingDate");
					oOpenItem.lDivisionNr = oSalesOrder.oMember.get_lProp("DivisionNr");
					oOpenItem.lPeriod = oSalesOrder.oMember.get_lProp("BookingPeriod");
					//Zahlungsbeginn von Valutadatum
					oOpenItem.dtInitialDate = oPayment.oMember.get_dtProp("ValutaDate");
                    // A payment without a valid valuta date starts its terms on the booking date.
                    if (!DataTypeFunctions.gbDate(oOpenItem.dtInitialDate))
						oOpenItem.dtInitialDate = oOpenItem.dtBookingDate;

					//TransactorID
					if (oSalesOrder.oMember.get_lProp("CentralTransactor") != 0)
					{
						// Account priority: a central transactor whose row sets TakeOpenItems and
						// has a customer ID comes first. InvoiceTo overrides it, and the order's
						// own customer and address are the fallback.
						lParentID = oSalesOrder.oMember.get_lProp("CentralTransactor"); 
						if (DataMethods.glGetDBValue(oClientInfo, "TakeOpenItems", "tdCentralTransactors",
							"TransactorID=" + lParentID) != 0)
						{
							int lTransactorCustomerID = DataMethods.glGetDBValue(oClientInfo, "TransactorCustomerID", "tdCentralTransactors",
								"TransactorID=" + lParentID);
							if (lTransactorCustomerID != 0)
							{
								oOpenItem.lAccountID = lTransactorCustomerID;
								oOpenItem.lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCustomers",
								"CustomerID=" + oOpenItem.lAccountID);
							}
						}
					}
					if (oSalesOrder.oMember.get_lProp("InvoiceTo") != 0)
					{
						oOpenItem.lAccountID = oSalesOrder.oMember.get_lProp("InvoiceTo");
						oOpenItem.lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCustomers",
								"CustomerID=" + oOpenItem.lAccountID);
					}

					if (oOpenItem.lAccountID == 0)
					{
						oOpenItem.lAccountID = oSalesOrder.oMember.get_lProp("CustomerID");
						oOpenItem.lAddressID = oSalesOrder.oMember.get_lProp("AddressID");
					}

					oOpenItem.sDocumentNr = oSalesOrder.oMember.get_sProp("OrderNumber");
					oOpenItem.sReferenceText = oSalesOrder.oMember.get_sProp("PaymentRefInfo");
					oOpenItem.dtDocumentDate = oOpenItem.dtBookingDate;
					oOpenItem.lPaymentCondition = oPayment.oMember.get_lProp("PaymentCondition");
					oOpenItem.sCollectionType = oPayment.oMember.get_sProp("CollectionType");
					oOpenItem.lPaymentTarget = oPayment.oMember.get_lProp("PaymentTarget");
					oOpenItem.lCashDiscountDuration1 = oPayment.oMember.get_lProp("CashDiscountDuration1");
					oOpenItem.lCashDiscountDuration2 = oPayment.oMember.get_lProp("CashDiscountDuration2");
					oOpenItem.cCashDiscountPercentage1 = oPayment.oMember.get_cProp("CashDiscountPercent1");
					oOpenItem.cCashDiscountPercentage2 = oPayment.oMember.get_cProp("CashDiscountPercent2");

					// Due dates are day offsets from the initial date. For example, an initial
					// date of the 1st, a target of 30 and a discount duration of 10 give due dates
					// of the 31st and the 11th.
					oOpenItem.dtDueDate = DataTypeFunctions.DateAdd("d", oOpenItem.lPaymentTarget, oOpenItem.dtInitialDate);
					oOpenItem.dtDueDateCashDiscount1 = DataTypeFunctions.DateAdd("d", oOpenItem.lCashDiscountDuration1, oOpenItem.dtInitialDate);
					oOpenItem.dtDueDateCashDiscount2 = DataTypeFunctions.DateAdd("d", oOpenItem.lCashDiscountDuration2, oOpenItem.dtInitialDate);
					oOpenItem.lRepresentativeID = oSalesOrder.oMember.get_lProp("RepresentativeID");
					oOpenItem.sCurrUnit = oSalesOrder.oMember.get_sProp("CurrUnit");
					oOpenItem.cInvoice = oPayment.oMember.get_cProp("PaymentSum");
					// The internal amount converts the payment sum, using the booking date and the
					// order's own currency rate.
					oOpenItem.cInvoiceInternal = Sys.Main.Currencies.gcCurrConvert(oClientInfo, 
						oOpenItem.cInvoice,
						oOpenItem.dtBookingDate, oOpenItem.sCurrUnit, oSalesOrder.oMember.get_dProp("CurrRate"), "", 0, true);

					oOpenItem.sMemo = "";
                    oOpenItem.sCreditCard = oPayment.oMember.get_sProp("CreditCard");
                    oOpenItem.sCreditCardNumber = oPayment.oMember.get_sProp("CreditCardNumber");
                    oOpenItem.sCreditCardCheckNumber = oPayment.oMember.get_sProp("CreditCardCheckNumber");
                    oOpenItem.lCreditCardValidTo = oPayment.oMember.get_lProp("CreditCardValidTo");
                    oOpenItem.sCreditCardPermission = oPayment.oMember.get_sProp("CreditCardPermission");
                    oOpenItem.sCreditCardHolder = oPayment.oMember.get_sProp("CreditCardHolder");

					oOpenItem.lTaxKey = lTaxKey;
					oOpenItem.lOPBankDataID = oPayment.oMember.get_lProp("BankDataID");


					
					lReferenceOrder = 0;
					// A manual open item number replaces the order number. Reference -1 then sends
					// the item to gbAddNewOpenItem unless this is an edit booking.
					if (Extensions.bIsNotNullOrEmpty(oSalesOrder.oMember.get_sProp("ManualOpenItemNumber")))
					{
						oOpenItem.sOpenItemNr = oSalesOrder.oMember.get_sProp("ManualOpenItemNumber");
						lReferenceOrder = -1;
					}

					//Gutschrift -> negativ
					if (oType.lFincancials == (int)SalesOrderType.enFinancials.InvoicePayment|| oType.lFincancials == (int)SalesOrderType.enFinancials.Credit)
					{
						// For these types both amounts are stored negated, as credits.
						oOpenItem.cInvoice = -oOpenItem.cInvoice;
						oOpenItem.cInvoiceInternal = -oOpenItem.cInvoiceInternal;
						if (lReferenceOrder == 0)
						{
                            // Without a manual number, the referenced order's number becomes the
                            // open item number, but only when that order's type has financials and
                            // the number is not empty.
                            lReferenceOrder = oSalesOrder.oMember.get_lProp("ReferenceOrderID");
                            if (lReferenceOrder > 0)
                            {
								int lRefType = DataMethods.glGetDBValue(oClientInfo, "OrderType", "tdSalesOrders",
									"OrderID=" + lReferenceOrder);
								int lFincancials = DataMethods.glGetDBValue(oClientInfo, "Fincancials", "tdSalesOrderTypes",
									"OrderType=" + lRefType);
								if (lFincancials != (int)SalesOrderType.enFinancials.noFinancials)
								{
									string sRef = DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdSalesOrders",
										"OrderID=" + lReferenceOrder);
									if (Extensions.bIsNotNullOrEmpty(sRef))
										oOpenItem.sOpenItemNr = sRef;
								}
							}
						}
					}
                    //Skonto
                    if (oSalesOrder.oMember.get_cProp("OrderSumGross") != decimal.Zero)
                    {
                        //anteilsmäßig die Summe für skontierfähige Positionen mitführen
						oOpenItem.lHasSumCashDiscountable = -1;
                        // The cash-discountable share is pro rata. A payment of 60 on an order
                        // with gross 100 and a discountable sum of 80 carries 48. The share is
                        // skipped when gross is zero, which keeps the division away from zero.
                        oOpenItem.cSumInvoicedCashDiscountable = oOpenItem.cInvoice * oSalesOrder.oMember.get_cProp("OrderSumCashDiscountable") / oSalesOrder.oMember.get_cProp("OrderSumGross");
                    }
					
					// The first payment keeps the base number and later ones get a suffix. With
					// three payments on order A100, the items are A100, A100.1 and A100.2.
					if (lPaymentIndex > 0)
						oOpenItem.sOpenItemNr += "." + lPaymentIndex;
					lPaymentIndex++;

                    //Event: SalesOrderFinancials/AddOpenItem
					DynamicObject oEventData = new DynamicObject();
					oEventData.set_Prop("OpenItem", oOpenItem);
					oEventData.set_Prop("Reference", lReferenceOrder);
					oEventData.set_Prop("Order", oSalesOrder);
					oEventData.set_Prop("Payment", oPayment);
					oEventData.set_Prop("OrderType", oType);
					dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderFinancials", "AddOpenItem",
															   "", oEventData);
					// Handlers may change the reference. A positive reference or an edit booking
					// goes to gbAddEditOpenItem, and anything else creates a new item.
					lReferenceOrder = oEventData.get_lProp("Reference");
					if (lReferenceOrder > 0|bEditBooking)
						bOK = OIDebtAccounting.gbAddEditOpenItem(oClientInfo, oOpenItem, lReferenceOrder, ref sMessageError);
					else
						bOK = OIDebtAccounting.gbAddNewOpenItem(oClientInfo, oOpenItem, ref sMessageError);
					if (!bOK)
					{
						if (Extensions.bIsNotNullOrEmpty(sMessageError))
							oClientInfo.oErrors.bAdd((int)dorrador.Sys.Errors.enBasicErrors.ErrorLongDescription, sMessageError, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
						return false;
					}
					else
					{
						// Keeps the number of the first open item written; the immediate payment
						// below is booked against that item.
						if (Extensions.bIsNullOrEmpty(sReferenceInfo))
							sReferenceInfo = oOpenItem.sOpenItemNr;
					}
				}

				#region Sofortzahlung: Zahlung bzw. Gutschrift
				// An immediate payment is booked when the order type, or the collection type of
				// the default payment condition, says so.
				if (gbDirectPayment(oClientInfo, oSalesOrder))
				{
					#region Skonto berechnen
					if (oSalesOrder.Payments.lCount() > 0)
					{
						SalesOrderPayment oPayment = oSalesOrder.Payments[0];
						cPaySkonto = oSalesOrder.oMember.get_cProp("OrderSumGross");
						// The discount uses the first payment's first discount rate on the order's
						// gross sum, rounded for cash. A gross of 200 at 2 percent gives a
						// discount of 4 and a payment of 196. Without payments, the full gross is
						// paid with no discount.
						cOuterPaySkonto = cPaySkonto * oPayment.oMember.get_cProp("CashDiscountPercent1") / 100;
						cOuterPaySkonto = Sys.Main.Currencies.gcCurrRoundCash(oClientInfo, cOuterPaySkonto, oSalesOrder.oMember.get_sProp("CurrUnit"));
						cPaySkonto = cPaySkonto - cOuterPaySkonto;
					}
					else
					{
						cPaySkonto = oSalesOrder.oMember.get_cProp("OrderSumGross");
						cOuterPaySkonto = 0;
					}
					#endregion

					//Zahlung buchen
					lPaymentAccount = oSalesOrder.oMember.get_lProp("PaymentAccount");
					// An order without a payment account falls back to the general property
					// Sales_PaymentAccount.
					if (lPaymentAccount==0)
						lPaymentAccount = Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "Sales_PaymentAccount");
					// The open item is found by the first open item number kept in the loop above.
					lOpenItemID = DataMethods.glGetDBValue(oClientInfo, "OpenItemID", "tdOpenItemsDebtMain", "OpenItemNr=" + DataTools.gsStr2Sql(sReferenceInfo));
					//"Zurückziehen" macht die positive Zahlung rückgängig
					if (oType.lFincancials > 0)
					{
						// Positive financials settings book a negative payment tagged with the
						// suffix _AS, and the others book a positive one tagged _A. Deleting the
						// entry with the same tag first stops a repeated run from booking the
						// payment twice.
						dorrador.Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdOpenItemsDebtSub", "OpenItemID=" + lOpenItemID + 
							@" AND DocumentNr=" + DataTools.gsStr2Sql(oSalesOrder.oMember.get_sProp("OrderNumber") + @"_AS"));
						OIDebtAccounting.gbAddPaymentEx(oClientInfo, lOpenItemID, oSalesOrder.oMember.get_dtProp("BookingDate"), oSalesOrder.oMember.get_sProp("CurrUnit"),
							-cPaySkonto, -cOuterPaySkonto, true, lPaymentAccount, oSalesOrder.oMember.get_sProp("OrderNumber") + "_AS");
					}
					else
					{
						dorrador.Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdOpenItemsDebtSub", "OpenItemID=" + lOpenItemID +
							@" AND DocumentNr=" + DataTools.gsStr2Sql(oSalesOrder.oMember.get_sProp("OrderNumber") + @"_A"));
						OIDebtAccounting.gbAddPaymentEx(oClientInfo, lOpenItemID, oSalesOrder.oMember.get_dtProp("BookingDate"), oSalesOrder.oMember.get_sProp("CurrUnit"),
							cPaySkonto, cOuterPaySkonto, true, lPaymentAccount, oSalesOrder.oMember.get_sProp("OrderNumber") + "_A");
					}
				}

				#endregion

				#region Altauftrag-Abrechnung: Alle Aufträge, welche auf diesem Änderungsauftrag basieren mit OI Fincancials = -3 aktualisieren und auf Komplett setzen
				// Collects the main position IDs of this order's positions into a comma-separated
				// list for the IN clause below.
				if (oType.lFincancials == (int)SalesOrderType.enFinancials.AltauftragAbrechnung)
				{
					string sMainPos = "";
					foreach (SalesOrderPos oPos in oSalesOrder.Positions)
					{
						if (oPos.oMember.get_lProp("MainPosID")!=0)
						{
							if (Extensions.bIsNotNullOrEmpty(sMainPos))
								sMainPos += ",";
							sMainPos += oPos.oMember.get_lProp("MainPosID");
						}
					}
					if (Extensions.bIsNotNullOrEmpty(sMainPos))
					{
						// Selects orders of the same customer whose type has financials -3 and
						// whose reference order is the initial order of one of these main
						// positions.
						string sWhere = "sot.Fincancials = -3 AND so.CustomerID=" + oSalesOrder.oMember.get_lProp("CustomerID") +
							" AND so.ReferenceOrderID IN (SELECT InitialOrderID FROM tdSalesOrderMainPos WHERE MainPositionID IN (" + sMainPos + "))";
						Recordset rsOrders = DataMethods.grsGetDBRecordset(oClientInfo, "so.OrderNumber", "tdSalesOrders so INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType", sWhere);
						while (!rsOrders.EOF)
						{
							lOpenItemID = DataMethods.glGetDBValue(oClientInfo, "OpenItemID", "tdOpenItemsDebtMain", "OpenItemNr=" + rsOrders["OrderNumber"].sValue.gs2Sql() + " AND CustomerID=" + oSalesOrder.oMember.get_lProp("CustomerID"));
							// Remaining balance is invoiced minus cash discount minus paid. Only
							// open items with a nonzero remainder are marked completed, and those
							// already at zero are left as they are.
							decimal cSum = DataMethods.gcGetDBValue(oClientInfo, "SumInvoicedInternal - SumCashDiscountInternal - SumPayedInternal", 
								"tdOpenItemsDebtMain", "OpenItemID=" + lOpenItemID);
							//Nicht auf 0 setzen, wenn der Anwender die Zahlung von (hier Betrag:0) noch verringern/erhöhen kann
							if (cSum != 0)
                                DataMethods2.glDBUpdate(oClientInfo, "tdOpenItemsDebtMain", "Completed=-1", "OpenItemID=" + lOpenItemID);

							rsOrders.MoveNext();
						}
					}
				}
				#endregion
			}
			return true;
		}

		/// <summary>
		/// Löscht den Zahlungseintrag aus der Fibu bzw. die Rechnung selbst
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="oSalesOrder"></param>
		/// <param name="oType"></param>
		/// <returns></returns>
		public static bool gbDeleteSalesOrderFinancials(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderType oType = null)
		{
			// Undoes creation: it removes the transfer entry, the immediate payment and the
			// order's open items, and stops at the first failure.
			string sMessageError = "";
			
			#region Setup
			if (oType == null)
			{
				oType = new SalesOrderType();
				if (!oType.gbInit(oClientInfo, oSalesOrder.oMember.get_lProp("OrderType")))
					return false;
			}
			#endregion

			if ((oType.lFincancials == (int)SalesOrderType.enFinancials.noFinancials))
				return true; //No financial settings for this order type
			
			//Fibu-Löschung geht auch ohne Kundenrechung (einfache Bestellung/Lieferung), definiert im Auftragstyp Fibu-Übergabe
			if (Sys.Permissions.Editions.gbCheckDBEditions(oClientInfo, "WWS1,KFM"))
			{
				if (!BusinessTasks.OpenItems.TransferAccounting.AccTransfer.gbDeleteTransferItem(oClientInfo, (int)SalesOrderType.enLogSource.SalesOrder, oSalesOrder.lOrderID))
					return false;
			}

			//Fincancials nur für KFM
			bool bForceOpenItems = Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_ForceOpenItems", false, 0, 0);
            if ((Sys.Permissions.Editions.gbCheckDBEditions(oClientInfo, "KFM,WWS16")) | bForceOpenItems)
            {
				if (gbDirectPayment(oClientInfo, oSalesOrder))
				{
					//Zahlung löschen
					int lOpenItemSubID = DataMethods.glGetDBValue(oClientInfo, "OpenItemID", "tdOpenItemsDebtSub", "BookingID="+ oSalesOrder.lOrderID+" AND BookingSource=0");
					if (lOpenItemSubID!=0)
					{
						//"Zurückziehen" macht die positive Zahlung rückgängig
						if (oType.lFincancials > 0)
						{
							// The suffix is chosen the same way as when the payment was booked, so
							// only that one payment entry is removed.
							DataMethods2.glDBDelete(oClientInfo, "tdOpenItemsDebtSub", "OpenItemID=" + lOpenItemSubID +
								@" AND DocumentNr=" + DataTools.gsStr2Sql(oSalesOrder.oMember.get_sProp("OrderNumber") + @"_AS"));
						}
						else
						{
							DataMethods2.glDBDelete(oClientInfo, "tdOpenItemsDebtSub", "OpenItemID=" + lOpenItemSubID +
								@" AND DocumentNr=" + DataTools.gsStr2Sql(oSalesOrder.oMember.get_sProp("OrderNumber") + @"_A"));
						}
					}
				}
				// The open items are deleted even when no immediate payment applied.
				bool bOK = OIDebtAccounting.gbDeleteOpenItem(oClientInfo, oSalesOrder.lOrderID, true, ref sMessageError);

                if (!bOK)
                {
                    if (Extensions.bIsNotNullOrEmpty(sMessageError))
                        oClientInfo.oErrors.bAdd((int)dorrador.Sys.Errors.enBasicErrors.ErrorLongDescription, sMessageError, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }
                
            }
			return true;
		}

		/// <summary>
		/// Rückgängig machen der Fibu-Übergabe (für Stornierung)
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="oSalesOrder"></param>
		/// <returns></returns>
		public static bool gbResetSalesOrderFinancials(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderType oType = null)
		{
			#region Setup
			// Cancellation only withdraws the transfer entry and leaves the open items and
			// payments in place.
			if (oType == null)
			{
				oType = new SalesOrderType();
				if (!oType.gbInit(oClientInfo, oSalesOrder.oMember.get_lProp("OrderType")))
					return false;
			}
			#endregion

			if ((oType.lFincancials == (int)SalesOrderType.enFinancials.noFinancials))
				return true; //No financial settings for this order type

			//Fibu-Löschung geht auch ohne Kundenrechung (einfache Bestellung/Lieferung), definiert im Auftragstyp Fibu-Übergabe
			if (Sys.Permissions.Editions.gbCheckDBEditions(oClientInfo, "WWS1,KFM"))
			{
				// A failed withdrawal returns false with no message added here.
				if (!BusinessTasks.OpenItems.TransferAccounting.AccTransfer.gbDeleteTransferItem(oClientInfo, (int)SalesOrderType.enLogSource.SalesOrder, oSalesOrder.lOrderID))
					return false;
			}

			return true;
		}

		/// <summary>
		/// Decides whether an order is paid at once. The type's DirectPayment setting is checked
		/// first, and Pos returns true.
		/// </summary>
		public static bool gbDirectPayment(ClientInfo oClientInfo, SalesOrder oSalesOrder)
		{ 
			int lDirectPayment = DataMethods.glGetDBValue(oClientInfo, "DirectPayment", "tdSalesOrderTypes", "OrderType="+oSalesOrder.oMember.get_lProp("OrderType"));
			if (lDirectPayment == (int)PublicEnums.wfEnumSignState.Pos)
				return true;
			//Zahlungsart prüfen
			if (lDirectPayment == (int)PublicEnums.wfEnumSignState.Unspecified)
			{
				// When the type leaves it unspecified, the collection type of the default payment
				// condition decides. The query only matches when that collection type is Pos
				// itself, so any other value gives false.
				lDirectPayment = DataMethods.glGetDBValue(oClientInfo, "ct.DirectPayment", "tdPaymentConditions pc INNER JOIN tdCollectionTypes ct ON ct.CollectionTypeID=pc.CollectionType",
					"pc.ConditionID=" + oSalesOrder.Payments.lDefaultPaymentCondition + " AND ct.DirectPayment=" + (int)PublicEnums.wfEnumSignState.Pos);
				if (lDirectPayment == (int)PublicEnums.wfEnumSignState.Pos)
					return true;
			}
			// Any other type setting, or a collection type that did not match, means no immediate
			// payment.
			return false;
		}
		#endregion
	}
}
