/*
 * Builds plain text and HTML fragments that describe a purchase order and its positions: a stock
 * warning when a product falls below its notification level, the payment terms block with cash
 * discount lines, variant and serial number tables, minimum and bundle quantity checks, quantity
 * formula text and text placeholders. The public methods that take IDs load a PurchaseOrder with
 * gbLoad, find the position and pass it to the object-based overloads. They return an empty
 * string, or "OK;" for the quantity check, when loading or the lookup fails. Most renderers first
 * raise a before-event through SysEvents and return the handler's text when it supplies one, so
 * custom code can replace the whole output. GeneralProperties settings turn features on and off
 * and choose the layout, and DataMethods lookups supply descriptions, currency signs and unit
 * conversions.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Base.ProductUnits;
using dorrador.BusinessTasks.Stock.StockVariants;
using dorrador.BusinessTasks.PPS.PPSOrders;
using dorrador.BusinessTasks.Purchase.Orders;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.BusinessTasks.Base.General;

namespace dorrador.FrontendApp.AspPurchaseTools
{
	/// <summary>
	/// These methods are called by jQuery AJAX GET to retrieve information
	/// about a purchase order or purchase position based on its ID
	/// </summary>
	public class PurchaseOrderInfo
	{

		/// <summary>
		/// Check if the stock of a product is below minimum stock
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="oPurchaseOrder"></param>
		/// <param name="oPurchasePos"></param>
		/// <param name="cQuantity"></param>
		/// <returns></returns>
		static public string gsGetStockNotification(ClientInfo oClientInfo, PurchaseOrder oPurchaseOrder, PurchaseOrderPos oPurchasePos, decimal cQuantity)
		{
			// rec holds the product row that is read below. cPending adds up the open quantities
			// of the order's other positions for the same product, which count against the stock.
			Recordset rec;
			decimal cStock;
			decimal cPending = 0;

			// Config
			if (GeneralProperties.glGetGeneralProperty(oClientInfo, "Purchase_StockWarning") == 0) { return ""; }
			// Returns an empty string unless both the Purchase_StockWarning setting and the
			// database edition check allow the warning. The next guard also returns an empty
			// string when the order type's WarehouseStock flag is anything other than -1.
			if (Sys.Permissions.Editions.gbCheckDBEditions(oClientInfo, "KFM2,WWS,FIL") == false) { return ""; }

			// Check notification flags
			if (DataMethods.glGetDBValue(oClientInfo, "WarehouseStock", "tdPurchaseOrderTypes", "OrderType=" + oPurchaseOrder.oMember.get_lProp("OrderType").ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != -1) { return ""; }

			// Check product
			if (oPurchasePos.oMember.get_cProp("UnitConversion") != 0M) { cQuantity = cQuantity * oPurchasePos.oMember.get_cProp("UnitConversion"); }

			// At this point cQuantity has already been multiplied by the position's UnitConversion
			// when that value is nonzero. Stock and StockNotification from this row are compared
			// in that converted quantity. BaseUnit and BaseDecimals are used only to format the
			// message.
			rec = DataMethods.grsGetDBRecordset(oClientInfo, "BaseUnit, BaseDecimals,Stock,StockNotification,ProductType", "tdProducts", "ProductID=" + oPurchasePos.oMember.get_lProp("ProductID").ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			// An unknown product gives no warning. The recordset is closed before the early
			// return.
			if (rec.EOF) { rec.Close(); return ""; }
			// Only product types whose IsStock flag is nonzero are checked. Any other type falls
			// through to the empty result at the end.
			if (DataMethods.glGetDBValue(oClientInfo, "IsStock", "tdProductTypes", "ProductTypeID=" + rec.get_Fields("ProductType").lValue.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0)
			{
				// Check stock
				cStock = -cQuantity;
				// A NULL Stock counts as zero, so in that case cStock stays at minus the ordered
				// quantity.
				if (!DataTypeFunctions.IsDBNull(rec.get_Fields("Stock").Value)) { cStock = cStock + rec.get_Fields("Stock").cValue; }
				// MainPosQuantity is added back, so that share of the position is not subtracted
				// as new stock demand.
				cStock = cStock + oPurchasePos.oMember.get_cProp("MainPosQuantity");

				// Scans every position of the same order. The current position is skipped by ID,
				// because its quantity was already taken from cStock.
				foreach (PurchaseOrderPos oPos in oPurchaseOrder.Positions)
				{
					// if order pos is not the same as the current position and is a product which is not free text or article
					if ((oPos.oMember.get_lProp("OrderPosID") != oPurchasePos.oMember.get_lProp("OrderPosID")) && (oPos.oMember.get_lProp("PosType") == 1) && (oPos.oMember.get_lProp("ProductID") == oPurchasePos.oMember.get_lProp("ProductID")))
					{
						// Each other product position (PosType 1) of the same product adds its
						// quantity times its UnitConversion, minus its MainPosQuantity. Unlike the
						// current position, a UnitConversion of zero here makes the converted
						// quantity zero.
						cPending += oPos.oMember.get_cProp("Quantity") * oPos.oMember.get_cProp("UnitConversion") - oPos.oMember.get_cProp("MainPosQuantity");
					}
				}

				// Example: Stock 50, cQuantity 10 with conversion 1, MainPosQuantity 0, and one
				// other position of 30 × 1 − 0. That gives cStock = 50 − 10 + 0 − 30 = 10. With a
				// StockNotification of 20, 10 < 20 and the message is returned.
				cStock = cStock - cPending;

				if (cStock < rec.get_Fields("StockNotification").cValue)
				{
					// The translated template uses $1 for the notification level and $2 for the
					// new stock. The literal backslash-n sequences in it are turned into CRLF line
					// breaks.
					string sNotification = Dictionary.gsTranslate(oClientInfo, "Der Meldebestand von $1 ist unterschritten !\\n\\nNeuer Bestand: $2");
					sNotification = StringFunctions.Replace(sNotification, "\\n", StringFunctions.vbCrLf());
					// Both numbers are formatted with the product's BaseDecimals and followed by
					// its BaseUnit.
					sNotification = StringFunctions.Replace(sNotification, "$1", DataTypeFunctions.gsFormatNumber(rec.get_Fields("StockNotification").cValue, rec.get_Fields("BaseDecimals").lValue) + " " + rec.get_Fields("BaseUnit").sValue);
					sNotification = StringFunctions.Replace(sNotification, "$2", DataTypeFunctions.gsFormatNumber(cStock, rec.get_Fields("BaseDecimals").lValue) + " " + rec.get_Fields("BaseUnit").sValue);
					return sNotification;
				}
			}

			// Also reached when the computed stock is at or above the notification level.
			return "";
		}

		/// <summary>
		/// Retrieve a stock notification from a a purchase order and position id
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="lPosID"></param>
		/// <param name="cQuantity"></param>
		/// <param name="lOrderID"></param>
		/// <returns>Notification message (can be empty)</returns>
		static public string gsGetStockNotificationID(ClientInfo oClientInfo, int lPosID, decimal cQuantity, int lOrderID)
		{
			// Loads the order by ID. A failed load gives an empty notification, the same as "no
			// warning".
			PurchaseOrder oPurchaseOrder = new PurchaseOrder();
			if (oPurchaseOrder.gbLoad(oClientInfo, lOrderID) == false) { return ""; }

			foreach (PurchaseOrderPos oPos in oPurchaseOrder.Positions)
			{
				// Uses the first position whose OrderPosID matches. If none matches, the method
				// falls through to an empty result.
				if (oPos.oMember.get_lProp("OrderPosID") == lPosID) { return gsGetStockNotification(oClientInfo, oPurchaseOrder, oPos, cQuantity); }
			}

			return "";
		}

		/// <summary>
		/// Get payment text for an purchase order
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="oPurchaseOrder"></param>
		/// <returns></returns>
		// Show payment info on a purchase order
		static public string gsGetPaymentText(ClientInfo oClientInfo, PurchaseOrder oPurchaseOrder)
		{
			// Uses the table layout (bNoTable false).
			return PurchaseOrderInfo.gsGetPaymentText(oClientInfo, oPurchaseOrder, false);
		}

		/// <summary>
		/// Get payment text for an purchase order
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="oPurchaseOrder"></param>
		/// <returns></returns>
		// Show payment info on a purchase order
		static public string gsGetPaymentText(ClientInfo oClientInfo, PurchaseOrder oPurchaseOrder, bool bNoTable)
		{
			// Any exception in the rendering is written to the system event log with the method
			// name and then thrown again to the caller.
			try
			{
				// bCashDiscount, bStop and sPayInfo live outside the payment loop and are only set
				// when a payment has a CollectionType. A payment without one therefore keeps the
				// values of the previous payment.
				bool bCashDiscount = false;
				bool bStop = false;
				string sCollectionType;
				string sPayInfo = "";
				int lDuration = 0;
				string sD, sT, sIntro, sText, sNull, sNoDiscount, sNullText, sUnit, sSign, sValuta;
				decimal cSum;
				decimal cRounded;
				decimal cPercentage;
				bool bFirst = false;
				bool bRenderZero;
				bool bPrintLine = false;
				DateTime dateValuta;
				string sLang;
				string sEventResult = "";
				// This event object is replaced for each payment inside the loop.
				DynamicObject oEventData = new DynamicObject();
				bool bPreHideFinalLine;
				bool bNoMargin;
				string sCashDiscountText= "";

				// bPreHideFinalLine can suppress the final "without discount" line (see below).
				// bNoMargin shrinks or removes the leading indentation of the lines.
				bPreHideFinalLine = GeneralProperties.gbGetGeneralProperty(oClientInfo, "PrintOrderPaymentHideFinalLine");
				bNoMargin = GeneralProperties.gbGetGeneralProperty(oClientInfo, "PrintOrderPaymentNoMargin");

				oEventData.set_Prop("Order", oPurchaseOrder);
				// If a handler of the GetPaymentText before-event returns any text, that text is
				// the whole result and nothing else is rendered.
				SysEvents.gbRaiseBeforeEventObject(oClientInfo, "PurchaseOrder", "GetPaymentText", "", oEventData, ref sEventResult);
				if (sEventResult.bIsNotNullOrEmpty()) { return sEventResult; }

				// Check payments
				if (oPurchaseOrder.Payments.lCount() < 1) { return ""; }

				// Language
				sLang = oPurchaseOrder.oMember.get_sProp("Language", "");
				// sNull is an optional text that replaces "0 days" on a cash discount period with
				// zero duration. It is translated into the order's language only when it is set.
				sNull = GeneralProperties.gsGetGeneralProperty(oClientInfo, "Sales_PaymentFirstNullText");
				if (sNull.bIsNotNullOrEmpty()) { sNull = Dictionary.gsTranslateUserLanguage(oClientInfo, sNull, sLang); }

				// An outer table is opened only in table mode and only when there are two or more
				// payments. Each payment then goes into its own row of it.
				FastString oFast = new FastString();
				if (!bNoTable) {
					if (oPurchaseOrder.Payments.lCount() > 1)
						oFast.bAppend("<table cellspacing=\"0\" cellpadding=\"0\">");
				}

				// Payments
				foreach (PurchaseOrderPayment oPayment in oPurchaseOrder.Payments)
				{
					// Text
					sCollectionType = oPayment.oMember.get_sProp("CollectionType", "");
					if (sCollectionType.bIsNotNullOrEmpty())
					{
						// The collection type decides three things: PrintCashDiscount enables the
						// discount lines, CollectionTypeDesc is appended to the intro text, and
						// StopPrintText ends the loop after this payment.
						bCashDiscount = DataMethods.glGetDBValue(oClientInfo, "PrintCashDiscount", "tdCollectionTypes", "CollectionTypeID=" + sCollectionType.gs2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
						sPayInfo = DataMethods.gsGetDBValue(oClientInfo, "CollectionTypeDesc", "tdCollectionTypes", "CollectionTypeID=" + sCollectionType.gs2Sql());
						bStop = DataMethods.gbGetDBValue(oClientInfo, "StopPrintText", "tdCollectionTypes", "CollectionTypeID=" + sCollectionType.gs2Sql(),false, PublicEnums.wfEnumDataSources.wfDataSourceData);
					}
					// With several payments each one gets a wrapper. bFirst adds an empty spacer
					// before every payment after the first.
					if (oPurchaseOrder.Payments.lCount() > 1)
					{
						if (bNoTable) { oFast.bAppend("<div>"); }
						else { oFast.bAppend("<tr><td>"); }

						if (bFirst)
						{
							if (bNoTable) { oFast.bAppend("&nbsp;</div><div>"); }
							else { oFast.bAppend("&nbsp;</td></tr><tr><td>"); }
						}
					}
					// In table mode each payment gets its own inner two-column table. It starts
					// with an empty two-cell row, and the intro spans both columns.
					if (bNoTable) { oFast.bAppend("<div>"); }
					else
					{
						oFast.bAppend("<table cellspacing=\"0\" cellpadding=\"0\">");

						oFast.bAppend("<tr><td></td><td></td></tr>");
						oFast.bAppend("<tr><td colspan=\"2\">");
					}

					oEventData = new DynamicObject();
					oEventData.set_Prop("Payment", oPayment);
					oEventData.set_Prop("Order", oPurchaseOrder);
					// A PaymentextIntro handler can set IntroText to replace the intro. Otherwise
					// the intro is Sales_PaymentText followed by the collection type description,
					// both translated into the order's language.
					SysEvents.gbRaiseBeforeEventObject(oClientInfo, "PurchaseOrderInfo", "PaymentextIntro", "", oEventData);
					if (oEventData.get_sProp("IntroText", "").bIsNotNullOrEmpty()) { oFast.bAppend(oEventData.get_sProp("IntroText", "")); }
					else
					{
						sIntro = GeneralProperties.gsGetGeneralProperty(oClientInfo, "Sales_PaymentText", "");
						oFast.bAppend(Dictionary.gsTranslateUserLanguage(oClientInfo, sIntro, sLang));
						oFast.bAppend(" " + Dictionary.gsTranslateUserLanguage(oClientInfo, sPayInfo, sLang));
					}
					// When no discount block follows and there are several payments, the payment's
					// own sum and currency sign go on the intro line. The indent is five
					// non-breaking spaces, or one with bNoMargin.
					if (!bCashDiscount)
					{
						if (oPurchaseOrder.Payments.lCount()>1) {
							string sSpace = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;";
							if (bNoMargin) { sSpace = "&nbsp;"; }
							sUnit = oPurchaseOrder.oMember.get_sProp("CurrUnit");
							sSign = DataMethods.gsGetDBValue(oClientInfo, "CurrSign", "tdCurrencies", "CurrUnit=" + sUnit.gs2Sql());
							cSum = oPayment.oMember.get_cProp("PaymentSum");
							oFast.bAppend(sSpace + Sys.Main.Currencies.gsCurrFormat(oClientInfo, cSum, sUnit) + " " + sSign);
						}
					}

					if(bNoTable) { oFast.bAppend("</div>"); }
					else { oFast.bAppend("</td></tr>"); }

					// The valuta date line appears only when the date differs from OrderDate and
					// OrderPrint_NoValutaDate is off.
					dateValuta = oPayment.oMember.get_dtProp("ValutaDate");
					if(dateValuta != oPurchaseOrder.oMember.get_dtProp("OrderDate")
						&& !GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrderPrint_NoValutaDate"))
					{
						if (bNoTable) { oFast.bAppend("<div>"); }
						else { oFast.bAppend("<tr><td colspan=\"2\">"); }

						oFast.bAppend(Dictionary.gsTranslateUserLanguage(oClientInfo, "Valutadatum", sLang));
						oFast.bAppend("&nbsp;&nbsp;" + dateValuta.ToShortDateString());

						if (bNoTable) { oFast.bAppend("</div>"); }
						else { oFast.bAppend("</td></tr>"); }
					}


					// A configured print text for the payment condition takes priority over the
					// generated discount lines. Its CRLF breaks are converted first, then any
					// remaining bare LF, so a CRLF becomes one <br>.
					sCashDiscountText = "";
					if (bCashDiscount)
					{
						sCashDiscountText = msGetCustomPaymentDiscountText(oClientInfo, oPurchaseOrder, oPayment);

						if (sCashDiscountText.bIsNotNullOrEmpty())
						{
							sCashDiscountText = StringFunctions.Replace(sCashDiscountText, StringFunctions.vbCrLf(), "<br>");
							sCashDiscountText = StringFunctions.Replace(sCashDiscountText, StringFunctions.Chr(10).ToString(), "<br>");

							if (bNoTable) { oFast.bAppend("<div>"); }
							else { oFast.bAppend("<tr><td>"); }

							oFast.bAppend(sCashDiscountText);

							if (bNoTable) { oFast.bAppend("</div>"); }
							else { oFast.bAppend("</td><td></td></tr>"); }

							// Clearing the flag here skips the generated discount block below for
							// this payment.
							bCashDiscount = false;
						}
					}

					if (bCashDiscount)
					{
						// sSpace indents the first column and becomes empty with bNoMargin.
						// sSpaceBlue always stays five spaces and surrounds the percent and
						// "without deduction" texts.
						string sSpace = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;";
						string sSpaceBlue = sSpace;
						if (bNoMargin) { sSpace = ""; }

						sD = Dictionary.gsTranslateUserLanguage(oClientInfo, "Tage", sLang);
						sT = Dictionary.gsTranslateUserLanguage(oClientInfo, "Tag", sLang);
						sText = Dictionary.gsTranslateUserLanguage(oClientInfo, "Skonto", sLang);
						sNoDiscount = Dictionary.gsTranslateUserLanguage(oClientInfo, "ohne Abzug", sLang);
						sValuta = Dictionary.gsTranslateUserLanguage(oClientInfo, "bis", sLang);

						decimal cSumGross = oPurchaseOrder.oMember.get_cProp("OrderSumGross");
						decimal cSumCashDiscountable = oPurchaseOrder.oMember.get_cProp("OrderSumCashDiscountable");
						sUnit = oPurchaseOrder.oMember.get_sProp("CurrUnit");
						sSign = DataMethods.gsGetDBValue(oClientInfo, "CurrSign", "tdCurrencies", "CurrUnit=" + sUnit.gs2Sql());
						// Bit 4 of the order type's StateOutput decides whether each period also
						// shows its end date, computed as ValutaDate plus the period's days.
						bRenderZero = (DataMethods.glGetDBValue(oClientInfo, "StateOutput", "tdPurchaseOrderTypes", "OrderType=" + oPurchaseOrder.oMember.get_lProp("OrderType").ToString()) & 4) != 0;
						dateValuta = oPayment.oMember.get_dtProp("ValutaDate");
						// lDuration is reset so that, after the two discount periods, it holds the
						// days of the last printed period, or 0 if none was printed.
						lDuration = 0;
						bPrintLine = false;

						// CashDiscountPercent 1
						cPercentage = oPayment.oMember.get_cProp("CashDiscountPercent1");
						// A discount period is printed only when its percent is positive and
						// either part of the order can be discounted or the gross sum is zero.
						if (cPercentage > 0 && (cSumCashDiscountable != 0 || cSumGross == 0))
						{
							lDuration = oPayment.oMember.get_lProp("CashDiscountDuration1");
							// duration
							if (bNoTable) { oFast.bAppend("<div>"); }
							else { oFast.bAppend("<tr><td>"); }

							// Day wording: zero days with sNull set prints sNull, 1 prints the
							// singular "Tag", and any other value prints the plural, all
							// translated.
							if (lDuration == 0 && sNull.bIsNotNullOrEmpty()) { oFast.bAppend(sSpace + sNull); }
							else if (lDuration == 1) { oFast.bAppend(sSpace + lDuration.ToString() + " " + sT); }
							else { oFast.bAppend(sSpace + lDuration.ToString() + " " + sD); }

							if (bRenderZero)
							{
								oFast.bAppend(" ( " + sValuta + " " + DataTypeFunctions.DateAdd("d", lDuration, dateValuta).ToShortDateString() + " )");
							}

							oFast.bAppend(sSpaceBlue + DataTypeFunctions.gsCStr(cPercentage) + " % " + sText + sSpaceBlue);
							if (!bNoTable) { oFast.bAppend("</td><td>"); }

							// skonto amount
							if (cSumGross == 0) { cRounded = 0; }
							else
							{
								// Only the discountable share of the gross sum is reduced.
								// Example: PaymentSum 1000, gross 1000, discountable 800 and 2 %
								// give 1000 × (1 − 0.8 × 0.02) = 984, which is then cash-rounded
								// for the currency. A gross sum of zero prints 0 and avoids the
								// division.
								cRounded = oPayment.oMember.get_cProp("PaymentSum") * (1 - cSumCashDiscountable / cSumGross * cPercentage / 100);
								cRounded = Sys.Main.Currencies.gcCurrRoundCash(oClientInfo, cRounded, sUnit);
							}

							oFast.bAppend(Sys.Main.Currencies.gsCurrFormat(oClientInfo, cRounded, sUnit) + " " + sSign);
							if (bNoTable) { oFast.bAppend("</div>"); }
							else { oFast.bAppend("</td></tr>"); }

							// Records that at least one discount line was printed, which the
							// final-line hiding rule needs.
							bPrintLine = true;
						}

						// CashDiscountPercent 2
						cPercentage = oPayment.oMember.get_cProp("CashDiscountPercent2");
						// The second discount period repeats the first with CashDiscountPercent2
						// and CashDiscountDuration2. If it is printed, lDuration now holds its
						// days.
						if (cPercentage > 0 && (cSumCashDiscountable != 0 || cSumGross == 0))
						{
							lDuration = oPayment.oMember.get_lProp("CashDiscountDuration2");
							// duration
							if (bNoTable) { oFast.bAppend("<div>"); }
							else { oFast.bAppend("<tr><td>"); }

							if (lDuration == 0 && sNull.bIsNotNullOrEmpty()) { oFast.bAppend(sSpace + sNull); }
							else if (lDuration == 1) { oFast.bAppend(sSpace + lDuration.ToString() + " " + sT); }
							else { oFast.bAppend(sSpace + lDuration.ToString() + " " + sD); }

							if (bRenderZero)
							{
								oFast.bAppend(" ( " + sValuta + " " + DataTypeFunctions.DateAdd("d", lDuration, dateValuta).ToShortDateString() + " )");
							}

							oFast.bAppend(sSpaceBlue + DataTypeFunctions.gsCStr(cPercentage) + " % " + sText + sSpaceBlue);
							if (!bNoTable) { oFast.bAppend("</td><td>"); }

							if (cSumGross == 0) { cRounded = 0; }
							else
							{
								cRounded = oPayment.oMember.get_cProp("PaymentSum") * (1 - cSumCashDiscountable / cSumGross * cPercentage / 100);
								cRounded = Sys.Main.Currencies.gcCurrRoundCash(oClientInfo, cRounded, sUnit);
							}

							oFast.bAppend(Sys.Main.Currencies.gsCurrFormat(oClientInfo, cRounded, sUnit) + " " + sSign);

							if (bNoTable) { oFast.bAppend("</div>"); }
							else { oFast.bAppend("</td></tr>"); }

							bPrintLine = true;
						}

						bool bHideCashDiscount = false;
						// Example: with bPreHideFinalLine set, a last printed period of 14 days
						// and a PaymentTarget of 14, the net line would repeat the same date and
						// is left out.
						if (bPreHideFinalLine && bPrintLine && lDuration == oPayment.oMember.get_lProp("PaymentTarget")) { bHideCashDiscount = true; }

						// CashDiscountdays
						lDuration = oPayment.oMember.get_lProp("PaymentTarget");

						if (bHideCashDiscount == false)
						{
							sNullText = "";
							// A payment target of zero can be replaced by the
							// Sales_PaymentNullText setting instead of a "0 days" net line.
							if (lDuration == 0) { sNullText = GeneralProperties.gsGetGeneralProperty(oClientInfo, "Sales_PaymentNullText", ""); }

							if (sNullText.bIsNullOrEmpty())
							{
								if (bNoTable) { oFast.bAppend("<div>"); }
								else { oFast.bAppend("<tr><td>"); }

								if (lDuration == 1) { oFast.bAppend(sSpace + lDuration.ToString() + " " + sT); }
								else { oFast.bAppend(sSpace + lDuration.ToString() + " " + sD); }

								if (bRenderZero)
								{
									oFast.bAppend(" ( " + sValuta + " " + DataTypeFunctions.DateAdd("d", lDuration, dateValuta).ToShortDateString() + " )");
								}

								// The net line shows the days, the optional end date, the
								// translated "ohne Abzug" text and the full PaymentSum without any
								// deduction.
								oFast.bAppend(sSpaceBlue + sNoDiscount + sSpaceBlue);
								if (!bNoTable) { oFast.bAppend("</td><td>"); }

								// payment sum
								cSum = oPayment.oMember.get_cProp("PaymentSum");
								oFast.bAppend(Sys.Main.Currencies.gsCurrFormat(oClientInfo, cSum, sUnit) + " " + sSign);

								if (bNoTable) { oFast.bAppend("</div>"); }
								else { oFast.bAppend("</td></tr>"); }
							}
							else
							{
								if (bNoTable) { oFast.bAppend("<div>"); }
								else { oFast.bAppend("<tr><td>"); }

								// The replacement text for a zero target is translated and printed
								// without an amount column.
								oFast.bAppend(sSpace + Dictionary.gsTranslateUserLanguage(oClientInfo, sNullText, sLang));

								if (bNoTable) { oFast.bAppend("</div>"); }
								else { oFast.bAppend("</td></tr>"); }
							}
						}
					}

					// Closes the payment's inner table. The multi-payment wrapper is closed next.
					if(!bNoTable)
						oFast.bAppend("</table>");

					if (oPurchaseOrder.Payments.lCount()>1) {
						if(bNoTable) { oFast.bAppend("</div>"); }
						else { oFast.bAppend("</td></tr>"); }
					}
					bFirst = true;

					// After a payment whose collection type has StopPrintText, the remaining
					// payments are not rendered. The outer table is still closed after the loop.
					if (bStop) { break; }
				}
				if(!bNoTable) {
					if (oPurchaseOrder.Payments.lCount() > 1) oFast.bAppend("</table>");
				}
				return oFast.sString;
			}
			catch (Exception e)
			{
				// The message is logged first and the exception is then thrown again.
				oClientInfo.LogSysEvent("Error in PurchaseOrderInfo.gsGetPaymentText: " + e.Message);
				throw e;
			}
		}

		/// <summary>
		/// Return the payment info of a purchase order
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="lOrderID"></param>
		/// <returns>Payment info (can be empty)</returns>
		static public string gsGetPaymentTextID(ClientInfo oClientInfo, int lOrderID)
		{
			PurchaseOrder oPurchaseOrder = new PurchaseOrder();
			// A failed load returns an empty string. Otherwise the table-layout overload renders
			// the loaded order.
			if (oPurchaseOrder.gbLoad(oClientInfo, lOrderID) == false) { return ""; }

			return gsGetPaymentText(oClientInfo, oPurchaseOrder);
		}

		/// <summary>
		/// Get product variants and serial numbers for a purchase order position
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="lOrderID"></param>
		/// <param name="lOrderPosID"></param>
		/// <returns></returns>
		static public string gsGetVariantsText(ClientInfo oClientInfo, int lOrderID, int lOrderPosID, bool bSerialNumbers=true)
		{
			PurchaseOrder oPurchaseOrder = new PurchaseOrder();
			if (oPurchaseOrder.gbLoad(oClientInfo, lOrderID) == false)
			{
				return "";
			}

			// Finds the position by OrderPosID through PurchaseOrderPosMethods and renders it with
			// the object-based overload.
			PurchaseOrderPos oPurchasePos = PurchaseOrderPosMethods.goGetPosition(oClientInfo, oPurchaseOrder, lOrderPosID);
			return gsGetVariantsText(oClientInfo, oPurchaseOrder, oPurchasePos, bSerialNumbers);
		}

		/// <summary>
		/// Get product variants for a purchase order position
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="oPurchaseOrder"></param>
		/// <param name="oPurchasePos"></param>
		/// <returns></returns>
		static public string gsGetVariantsText(ClientInfo oClientInfo, PurchaseOrder oPurchaseOrder, PurchaseOrderPos oPurchasePos, bool bSerialNumbers=true)
		{
			// Returns an empty string when the position has neither the HasVariants nor the
			// HasSerialNumbers flag, or when it has no variant entries.
			FastString sResult;
			string sItem, sSort, sOrder, sLang;
			bool bFirst;
			string sFormat = "";
			Recordset rsSerialNumbers;

			// Has variants?
			if (oPurchasePos.oMember.get_lProp("HasVariants") == 0 && oPurchasePos.oMember.get_lProp("HasSerialNumbers") == 0) { return ""; }

			// Get variants
			if (oPurchasePos.Variants.Count() == 0) { return ""; }

			// Sort Variants
			int lSortOrder = GeneralProperties.glGetGeneralProperty(oClientInfo, "PrintSortVariantDesc");
			// PrintSortVariantDesc picks the order: -1 sorts by VariantDesc, 2 sorts by the order
			// index of the dimension values, and any other value keeps the position's own variant
			// order.
			Collection oSortedVariants = new Collection();
			if (lSortOrder == -1)
			{
				// Alphabetical from from db field "VariantDesc"
				SortedList<string, PurchaseOrderPosVar> oSortList = new SortedList<string, PurchaseOrderPosVar>();
				foreach (PurchaseOrderPosVar oVariant in oPurchasePos.Variants)
				{
					sSort = DataMethods.gsGetDBValue(oClientInfo, "VariantDesc", "tdProductVariants", "ProductID=" + oPurchasePos.oMember.get_lProp("ProductID").ToString() + " AND VariantID=" + oVariant.oMember.get_lProp("VariantID").ToString());
					// SortedList rejects duplicate keys, so a repeated VariantDesc gets a numbered
					// suffix that keeps it after the earlier entries.
					string sSortKey = sSort;
					int lDup = 0;
					while (oSortList.ContainsKey(sSortKey))
					{
						lDup++;
						// Example: two variants described "Red" get the keys "Red" and "Red
						// 00001".
						sSortKey = sSort + " " + lDup.ToString("00000");
					}
					oSortList.Add(sSortKey, oVariant);
				}

				// SortedList yields its values in ascending key order, using the default string
				// comparer.
				foreach (PurchaseOrderPosVar oVariant in oSortList.Values) { oSortedVariants.Add(oVariant); }
			}
			else if (lSortOrder == 2)
			{
				// Combined sorting from combined order index 
				SortedList<string, PurchaseOrderPosVar> oSortList = new SortedList<string, PurchaseOrderPosVar>();
				int lVariantID, lOrderIndex, lCount = 0;
				foreach (PurchaseOrderPosVar oVariant in oPurchasePos.Variants)
				{
					sSort = "VO";
					// The product's dimensions are read in OrderIndex order, so each variant's key
					// lists its value indices in the same dimension order.
					FastRecordset frsCombined = DataMethods.gfrsGetFastRecordset(oClientInfo, "DimensionID", "tdProductDimensions", "ProductID=" + oPurchasePos.oMember.get_lProp("ProductID").ToString(), "", "OrderIndex");

					while (!frsCombined.EOF)
					{
						// For each dimension, the variant's value ID is looked up in
						// tdDimensionCombinations and then that value's OrderIndex in
						// tdDimensionValues.
						lVariantID = DataMethods.glGetDBValue(oClientInfo, "DimensionValueID", "tdDimensionCombinations", "VariantID=" + oVariant.oMember.get_lProp("VariantID").ToString() + " AND DimensionID=" + frsCombined[0].lValue.ToString());
						lOrderIndex = DataMethods.glGetDBValue(oClientInfo, "OrderIndex", "tdDimensionValues", "DimensionID=" + frsCombined[0].lValue.ToString() + " AND ValueID=" + lVariantID.ToString());
						// Example: color index 3 and size index 12 for the first variant give the
						// key "VO_00003_00012_1". The running count at the end keeps keys unique
						// when two variants have the same indices.
						sSort += "_" + StringFunctions.Format(lOrderIndex, "00000");
						frsCombined.MoveNext();
					}
					lCount++;
					sSort += "_" + lCount.ToString();
					oSortList.Add(sSort, oVariant);
				}
				foreach (PurchaseOrderPosVar oVariant in oSortList.Values) { oSortedVariants.Add(oVariant); }
			}
			else
			{
				// No sorting
				oSortedVariants = oPurchasePos.Variants;
			}
			// Event raisen
			DynamicObject oEventData = new DynamicObject();
			oEventData.set_Prop("PurchaseOrder", oPurchaseOrder);
			oEventData.set_Prop("PurchasePos", oPurchasePos);
			oEventData.set_Prop("SerialNumbers", bSerialNumbers);
			// A GetVariantsText handler receives the order, the position and the serial number
			// flag, and can replace the whole result by setting VariantsText.
			SysEvents.gbRaiseBeforeEventObject(oClientInfo, "PurchaseOrder", "GetVariantsText", "", oEventData);
			if (oEventData.get_sProp("VariantsText", "").bIsNotNullOrEmpty())
			{
				return oEventData.get_sProp("VariantsText", "");
			}


			// init
			sLang = oPurchaseOrder.oMember.get_sProp("Language", "");
			sResult = new FastString();

			// The table carries a wfVar attribute. Every row below uses the clsComb class.
			sResult.bAppend("<TABLE wfVar=\"1\" width=\"100%\" CELLSPACING=\"0\" CELLPADDING=\"0\">");

			// sFormat adds left padding to the serial number cells, and only when the position has
			// more than one variant.
			if (oPurchasePos.Variants.Count() > 1)
				sFormat = "style={padding-left:15px}";
			bool bVariantDescSingleTranslate = GeneralProperties.gbGetGeneralProperty(oClientInfo, "VariantDescSingleTranslate");
			bool bAddChargePrefixOnCombinedDimensions = GeneralProperties.gbGetGeneralProperty(oClientInfo, "AddChargePrefixOnCombinedDimensions");
			bool bQuantityDisplayed = false;
			bool bPurchaseNumDisplayed = false;
			// ProductID is read once because it is used in every lookup inside the loop.
			int lProdId = oPurchasePos.oMember.get_lProp("ProductID");
			// Variants zeilenweise durchlaufen
			foreach (PurchaseOrderPosVar oVariant in oSortedVariants)
			{
				int lVariantID = oVariant.oMember.get_lProp("VariantID");

				// The description row is only written for positions with variants. Positions with
				// serial numbers only go straight to the serial number block.
				if (oPurchasePos.oMember.get_lProp("HasVariants") != 0)
				{
					bool bChargeText = false;
					// With AddChargePrefixOnCombinedDimensions, the charge text is always placed
					// in front, joined to the variant description by " / ", or it stands alone
					// when the description is empty.
					if (bAddChargePrefixOnCombinedDimensions)
					{
						string sChargeText = msGetChargeText(oClientInfo, lVariantID, sLang, false);
						sItem = StockVariant.gsGetVariantDesc(oClientInfo, lVariantID, lProdId, sLang, true, true);
						if (sChargeText.bIsNotNullOrEmpty()) sItem = sItem.bIsNullOrEmpty() ? sChargeText : sChargeText + " / " + sItem;
						bChargeText = true;
					}
					else if (bVariantDescSingleTranslate)
					{
						sItem = StockVariant.gsGetVariantDesc(oClientInfo, lVariantID, lProdId, sLang, false, true );
					}
					else
					{
						sItem = DataMethods.gsGetDBValue(oClientInfo, "VariantDesc", "tdProductVariants", "ProductID=" + lProdId.ToString() + " AND VariantID=" + lVariantID.ToString());
						sItem = Dictionary.gsTranslateUserLanguage(oClientInfo, sItem, sLang, "Variants");
					}
					// In the other two modes the charge text is put in front only when the variant
					// has a charge dimension and no dimension outside types 2 and 3. The charge
					// expiration date text is always appended.
					if (!bChargeText) sItem = msGetChargeText(oClientInfo, lVariantID, sLang, true) + sItem;
					sItem += msGetChargeDateText(oClientInfo, lVariantID, sLang);

					// Looks up the supplier's own order number for this product variant. An empty
					// result leaves out the order number cell.
					string sNum = DataMethods.gsGetDBValue(oClientInfo, "ProductPurchaseNumber", "tdProductSupplierVariants", 
									"ProductID=" + lProdId + 
									" AND VariantID=" + lVariantID + 
									" AND SupplierID=" + oPurchaseOrder.oMember.get_lProp("SupplierID"));

					sResult.bAppend("<TR>");
					sResult.bAppend("<TD class=\"clsComb\">" + sItem + "</TD>");
					// The quantity cell appears only when the position has several variants. The
					// two flags remember which extra columns were written, so the serial number
					// rows can span them.
					if (oPurchasePos.Variants.Count() > 1)
					{
						sResult.bAppend("<TD class=\"clsComb\" valign=\"bottom\" align=\"right\"><nobr>" +
							DataTypeFunctions.gsFormatNumber(Convert.ToDecimal(oVariant.oMember.get_sProp("Quantity")),
								oPurchasePos.oMember.get_lProp("QuantityDecimals")) + " " +
							Dictionary.gsTranslateUserLanguage(oClientInfo, oPurchasePos.oMember.get_sProp("Unit"), sLang) + "</nobr></TD>");
							bQuantityDisplayed = true;
					}
					if(sNum.bIsNotNullOrEmpty())
					{
						var sNumberLabel = GeneralProperties.gsGetGeneralProperty(oClientInfo, "PurchasePrint_PurchaseNumberText");
						// When PurchasePrint_PurchaseNumberText is empty, the label falls back to
						// "Bestellnummer" before translation.
						if (sNumberLabel.bIsNullOrEmpty()) sNumberLabel = "Bestellnummer";
						sResult.bAppend("<TD class=\"clsComb\" valign=\"bottom\" align=\"right\"><nobr>" +
							Dictionary.gsTranslateUserLanguage(oClientInfo, sNumberLabel, sLang) + ": " + sNum + "</nobr></TD>");
						bPurchaseNumDisplayed = true;
					}
					sResult.bAppend("</TR>");
				}
				
				if (bSerialNumbers && oVariant.SerialNumbers.Count() > 0)
				{
					// The delimiter defaults to ";". For ";" or "," a space is added, and in print
					// mode also <wbr/>, an HTML hint that a long list may wrap there.
					string sDelimiter = GeneralProperties.gsGetGeneralProperty(oClientInfo, "SerialNumberTextDelimiter");
					if (sDelimiter.bIsNullOrEmpty())
						sDelimiter = ";";
					if (sDelimiter == ";" || sDelimiter==",")
						{
						sDelimiter += " ";
						if (oPurchaseOrder.oMember.get_bProp("tmpPrintMode", false)) sDelimiter += "<wbr/>";
					}

					// Joins the variant's SerialNumbers entries with commas to form the list for
					// the IdentGroup IN clause.
					sOrder = "";
					foreach (object oItem in oVariant.SerialNumbers)
					{
						if (sOrder.bIsNotNullOrEmpty()) { sOrder += ","; }
						sOrder += oItem;
					}
					int lDimension = 0;
					// Ermittlung des Sortier-Merkmals für die Seriennummer
					rsSerialNumbers = DataMethods.grsGetDBRecordset(oClientInfo, "s.DimensionID",
						"tdSerialNumbers s INNER JOIN tdProductDimensions pd ON s.DimensionID=pd.DimensionID " +
						" AND pd.ProductID=" + lProdId,
						"IdentGroup IN (" + sOrder + ") " +
						" AND s.ProductID=" + lProdId + " AND s.VariantID=" + lVariantID, "", "pd.OrderIndex");
					// Picks the DimensionID of the lowest-OrderIndex product dimension that has
					// matching serial rows. When there is none, lDimension stays 0.
					if (!rsSerialNumbers.EOF)
						lDimension = rsSerialNumbers.get_Fields("DimensionID").lValue;
					rsSerialNumbers.Close();

					// The column count is 1 plus one for each extra column written so far. The
					// flags can be set by an earlier variant, not only by the current one.
					int lColumns = 1;
					if (bQuantityDisplayed)
						lColumns++;
					if (bPurchaseNumDisplayed)
						lColumns++;

					// Loads the serial numbers of the chosen dimension, sorted by SerialNumber.
					rsSerialNumbers = DataMethods.grsGetDBRecordset(oClientInfo, "SerialNumber","tdSerialNumbers", 
						"IdentGroup IN (" + sOrder + ") " +
						" AND ProductID=" + lProdId + " AND VariantID=" + lVariantID + " AND DimensionID=" + lDimension, "", "SerialNumber");
					// One serial number gives a single "Seriennummer:" line, several give a
					// heading followed by a delimited list, and none gives no row.
					if (rsSerialNumbers.RecordCount == 1)
					{
						sResult.bAppend("<TR>");
						sResult.bAppend("<TD class=\"clsComb\" ");
						if(lColumns>1)
							sResult.bAppend(" COLSPAN =\"" + lColumns + "\" ");
						sResult.bAppend(sFormat + ">");
						sResult.bAppend(Dictionary.gsTranslateUserLanguage(oClientInfo, "Seriennummer:", sLang) + " " + rsSerialNumbers.get_Fields("SerialNumber").sValue);
						sResult.bAppend("</TD></TR>");
					}
					else if (rsSerialNumbers.RecordCount > 1)
					{
						// This row id is written for every variant that has several serial
						// numbers, so it can occur more than once in the table.
						sResult.bAppend("<TR id=\"trSerialNumbers\">");
						sResult.bAppend("<TD class=\"clsComb\" ");
						if (lColumns > 1)
							sResult.bAppend(" COLSPAN =\"" + lColumns + "\" ");
						sResult.bAppend(sFormat + ">");
						sResult.bAppend(Dictionary.gsTranslateUserLanguage(oClientInfo, "Seriennummern", sLang));
						sResult.bAppend("<BR>");
						bFirst = true;
						while (!rsSerialNumbers.EOF)
						{
							if (!bFirst) { sResult.bAppend(sDelimiter); }
							sResult.bAppend(rsSerialNumbers.get_Fields("SerialNumber").sValue);
							bFirst = false;
							rsSerialNumbers.MoveNext();
						}
						sResult.bAppend("</TD></TR>");
					}
					rsSerialNumbers.Close();
				}
			}
			sResult.bAppend("</TABLE>");
			return sResult.sString;
		}

		/// <summary>
		/// Retrieve a multi dimensional product order position's main variants (= total quantity per variant) from an order position
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="lOrderID"></param>
		/// <param name="lOrderPosID"></param>
		/// <returns>Product main variant info (can be empty)</returns>
		static public string gsGetMainVariantsText(ClientInfo oClientInfo, int lOrderID, int lOrderPosID)
		{
			// Sums the variant quantities of the position per main variant. tdProductVariants is
			// joined twice, the second time to get the main variant's description, and the
			// quantity unit and decimals are taken from the position.
			string sFields = "SUM(sopv.Quantity) as QuantitySum, pv.MainVariantID, pv2.VariantDesc, sop.Unit, sop.QuantityDecimals";
			string sGroup = "pv.MainVariantID, pv2.VariantDesc, sop.Unit, sop.QuantityDecimals";
			string sRecordset = "tdPurchaseOrderPosVariants sopv "
				+ " INNER JOIN tdPurchaseOrderPos sop ON sopv.OrderPosID = sop.OrderPosID "
				+ " INNER JOIN tdProductVariants pv ON sopv.VariantID = pv.VariantID "
				+ " INNER JOIN tdProductVariants pv2 ON pv.MainVariantID = pv2.VariantID ";

			// The groups are sorted by the main variant description. Only the position ID filters
			// the rows.
			Recordset rsVariants = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sRecordset, "sopv.OrderPosID=" + lOrderPosID, sGroup, "pv2.VariantDesc");
			// No rows means no table is written at all.
			if (rsVariants.EOF)
			{
				return "";
			}

			FastString sResult = new FastString();

			sResult.bAppend("<TABLE wfVar=\"1\" width=\"100%\" CELLSPACING=\"0\" CELLPADDING=\"0\">");

			// Variants zeilenweise durchlaufen
			while (!rsVariants.EOF)
			{
				sResult.bAppend("<TR>");
				// Descriptions and units are written as stored, without translation.
				sResult.bAppend("<TD class=\"clsComb\">" + rsVariants.get_Item("VariantDesc").sValue + "</TD>");
				// The summed quantity column appears only when there are two or more main variant
				// groups.
				if (rsVariants.RecordCount > 1)
				{
					sResult.bAppend("<TD class=\"clsComb\" valign=\"bottom\" align=\"right\"><nobr>"
						+ DataTypeFunctions.gsFormatNumber(rsVariants.get_Item("QuantitySum").cValue,
							rsVariants.get_Item("QuantityDecimals").lValue) + " "
						+ rsVariants.get_Item("Unit").sValue + "</nobr></TD>");
				}
				sResult.bAppend("</TR>");
				rsVariants.MoveNext();
			}

			sResult.bAppend("</TABLE>");
			return sResult.sString;
		}

		/// <summary>
		/// Check purchase conditions for a purchase order
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="lPosID"></param>
		/// <param name="cQuantity"></param>
		/// <param name="lOrderID"></param>
		/// <returns></returns>
		static public string gsGetMinQuantityText(ClientInfo oClientInfo, int lPosID, decimal cQuantity, int lOrderID)
		{
			PurchaseOrder oPurchaseOrder;
			PurchaseOrderPos oPurchasePos = null;
			decimal cMinQuantity, cBundleQuantity;
			string sPurchaseUnit = "";
			string sUnit;
			int lProductID, lSupplierID;
			// The result format is "OK;" when nothing needs reporting, "MQ;" followed by the
			// minimum quantity, or "BQ;" followed by the next bundle multiple. A failed load, an
			// unknown position or a position that is not a product all give "OK;".
			string sResult = "OK;";

			// Load order
			oPurchaseOrder = new PurchaseOrder();
			if (oPurchaseOrder.gbLoad(oClientInfo, lOrderID) == false) { return sResult; }

			// Retrieve pos
			foreach (PurchaseOrderPos oPos in oPurchaseOrder.Positions)
			{
				if (oPos.oMember.get_lProp("OrderPosID") == lPosID)
				{
					oPurchasePos = oPos;
					break;
				}
			}

			if (oPurchasePos == null) { return sResult; }

			// Check type
			if (oPurchasePos.oMember.get_lProp("PosType") != 1) { return sResult; }

			lProductID = oPurchasePos.oMember.get_lProp("ProductID");
			lSupplierID = oPurchaseOrder.oMember.get_lProp("SupplierID");

			// Minimum quantity
			cMinQuantity = DataMethods.gcGetDBValue(oClientInfo, "MinQuantity", "tdProductSuppliers", "ProductID=" + lProductID + " AND SupplierID=" + lSupplierID);
			// The supplier's minimum quantity is given in its PurchaseUnit. When that differs from
			// the position's Unit, it is converted in place through the ref parameter before the
			// comparison.
			if (cMinQuantity > 0)
			{
				sPurchaseUnit = DataMethods.gsGetDBValue(oClientInfo, "PurchaseUnit", "tdProductSuppliers", "ProductID=" + lProductID + " AND SupplierID=" + lSupplierID);
				sUnit = oPurchasePos.oMember.get_sProp("Unit");
				if (sPurchaseUnit != sUnit) { ProductUnit.gbConvertUnitToUnit(oClientInfo, cMinQuantity, sPurchaseUnit, lProductID, ref cMinQuantity, "", sUnit); }
				// The minimum is checked before the bundle size, so a quantity below the minimum
				// always reports MQ, even when the bundle rule would also apply.
				if (cMinQuantity > cQuantity) { return "MQ;" + DataTypeFunctions.gsCStr(cMinQuantity); }
			}

			// Bundle quantity
			cBundleQuantity = DataMethods.gcGetDBValue(oClientInfo, "BundleQuantity", "tdProductSuppliers", "ProductID=" + lProductID + " AND SupplierID=" + lSupplierID);
			if (cBundleQuantity > 0)
			{
				decimal cConvertedQuantity = 0;
				// Reuses the PurchaseUnit already read in the minimum branch. It is fetched again
				// only when that branch did not run.
				if (sPurchaseUnit.bIsNullOrEmpty())
				{
					sPurchaseUnit = DataMethods.gsGetDBValue(oClientInfo, "PurchaseUnit", "tdProductSuppliers", "ProductID=" + lProductID + " AND SupplierID=" + lSupplierID);
				}

				sUnit = oPurchasePos.oMember.get_sProp("Unit");
				if (sPurchaseUnit != sUnit) { ProductUnit.gbConvertUnitToUnit(oClientInfo, cBundleQuantity, sPurchaseUnit, lProductID, ref cBundleQuantity, "", sUnit); }

				// Checked again because the unit conversion can change the bundle quantity.
				if (cBundleQuantity > 0)
				{
					// Rounds up to a whole number of bundles. Example: bundle 12 and quantity 30
					// give Fix(2.5) = 2, so 24, which is less than 30, becomes 36 and the result
					// is "BQ;36". A quantity of 24 stays at 24 and gives "OK;".
					int Cnt = DataTypeFunctions.glCInt(DataTypeFunctions.Fix(cQuantity / cBundleQuantity));

					cConvertedQuantity = cBundleQuantity * Cnt;
					if (cConvertedQuantity < cQuantity) cConvertedQuantity = cConvertedQuantity + cBundleQuantity;
				}

				// If the converted bundle quantity is not positive, cConvertedQuantity stays 0 and
				// no BQ is reported.
				if (cConvertedQuantity > cQuantity) { return "BQ;" + DataTypeFunctions.gsCStr(cConvertedQuantity); }
			}

			return sResult;
		}

		/// <summary>
		/// Get the quantity formula text for a purchase position if it has a quantity formula
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="oOrder"></param>
		/// <param name="oPos"></param>
		/// <returns>Quantity formula text</returns>
		static public string gsGetQuantityFormulaText(ClientInfo oClientInfo, PurchaseOrder oOrder, PurchaseOrderPos oPos)
		{
			// A QuantityFormula of 0 means the position has no formula, and the text is empty.
			int lFormulaID = oPos.oMember.get_lProp("QuantityFormula");
			if (lFormulaID == 0) { return ""; }

			int I;
			string sFormula = DataMethods.gsGetDBValue(oClientInfo, "FormulaText", "tdQuantityFormulas", "FormulaID=" + lFormulaID.ToString());
			string sLang = oOrder.oMember.get_sProp("Language", "");
			string sValue;
			string[] aNames = QuantityFormulas.gasGetParameterNames(oClientInfo, lFormulaID);
			string[] aValues = StringFunctions.Split(oPos.oMember.get_sProp("QuantityFormulaValues", ""), ";");
			// Each [Name] in the formula is replaced by the position's value followed by the
			// translated name in brackets. Missing values count as "0". Example: names Length and
			// Width, values "2;3" and "[Length]*[Width]" give "2(Length)*3(Width)".
			for (I = 0; I <= BasicFunctions.UBound(aNames); I++)
			{
				if (I <= BasicFunctions.UBound(aValues)) sValue = aValues[I]; else sValue = "0";
				sValue += "(" + Dictionary.gsTranslateUserLanguage(oClientInfo, aNames[I], sLang) + ")";
				sFormula = StringFunctions.Replace(sFormula, "[" + aNames[I] + "]", sValue);
			}

			// The $UnitConversion$ token takes the conversion of the formula's ProductUnit from
			// tdProductUnits. When the formula names no unit, the position's own UnitConversion is
			// used.
			if (StringFunctions.InStr(-1, sFormula, "$UnitConversion$", false) > -1)
			{
				decimal cConversion = 0;
				string sProductUnit = DataMethods.gsGetDBValue(oClientInfo, "ProductUnit", "tdQuantityFormulas", "FormulaID=" + lFormulaID.ToString());
				if (sProductUnit.bIsNullOrEmpty())
				{
					cConversion = oPos.oMember.get_cProp("UnitConversion");
				}
				else
				{
					int lProductID = oPos.oMember.get_lProp("ProductID");
					cConversion = DataMethods.gcGetDBValue(oClientInfo, "UnitConversion", "tdProductUnits", "ProductID=" + lProductID.ToString() + " AND Unit=" + sProductUnit.gs2Sql());
				}
				sFormula = StringFunctions.Replace(sFormula, "$UnitConversion$", DataTypeFunctions.gsCStr(cConversion), false);
			}

			// CRLF is removed before lone CR and LF, which puts the formula text on a single line.
			sFormula = StringFunctions.Replace(sFormula, StringFunctions.vbCrLf(), "");
			sFormula = StringFunctions.Replace(sFormula, StringFunctions.vbCr(), "");
			sFormula = StringFunctions.Replace(sFormula, StringFunctions.vbLf(), "");

			return sFormula;
		}

		#region private
		/// <summary>
		/// Get product variants or charge text for a variant
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="lVariantID"></param>
		/// <param name="sLanguage"></param>
		/// <returns></returns>
		static private string msGetChargeText(ClientInfo oClientInfo, int lVariantID, string sLanguage, bool bOnlyIfSingleChargeDimension)
		{
			// OrderChargesText is the template for the charge prefix. When it is not set, no
			// variant gets a prefix.
			string sResult = GeneralProperties.gsGetGeneralProperty(oClientInfo, "OrderChargesText");
			//Return "", if string not set
			if (sResult.bIsNullOrEmpty()) { return ""; }

			// check for charges
			Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "d.DimensionID",
				"tdDimensionCombinations dc " +
				" INNER JOIN tdDimensions d ON dc.DimensionID=d.DimensionID ",
				"dc.VariantID=" + lVariantID + " AND d.DimensionType=3 ");

			// if charge found...
			if (!rs.EOF)
			{
				// $Name$ is replaced with the description of the first charge dimension
				// (DimensionType 3) found for the variant.
				if (StringFunctions.InStr(-1, sResult, "$Name$", false) != 0 ) 
				{ 
					string sDimensionDesc = DataMethods.gsGetDBValue(oClientInfo, "DimensionDesc", "tdDimensions",
						"DimensionID =" + rs.get_Item(0).lValue);
					sResult = StringFunctions.Replace(sResult, "$Name$", sDimensionDesc, false); 
				}
				// ...translate the charge text
				sResult = Dictionary.gsTranslateUserLanguage(oClientInfo, sResult, sLanguage);
				// Without the single-dimension restriction, the text is returned whenever a charge
				// dimension exists. The trailing space separates it from the description that
				// follows.
				if(bOnlyIfSingleChargeDimension == false)
					return sResult +" ";
				//... check for other dimensions
				rs = DataMethods.grsGetDBRecordset(oClientInfo, "d.DimensionID",
				"tdDimensionCombinations dc " +
				" INNER JOIN tdDimensions d ON dc.DimensionID=d.DimensionID ",
				"dc.VariantID=" + lVariantID + " AND d.DimensionType<>3 AND d.DimensionType<>2 ");
				// With the restriction, the text is returned only when the variant has no
				// dimension other than types 2 and 3.
				if (rs.EOF)
					return sResult + " ";
			}

			// Reached when the variant has no charge dimension, or when the restriction finds
			// other dimensions.
			return "";
		}

		/// <summary>
		/// Get the expiration date text of the charge of a variant
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="lVariantID"></param>
		/// <param name="sLanguage"></param>
		/// <returns></returns>
		static private string msGetChargeDateText(ClientInfo oClientInfo, int lVariantID, string sLanguage)
		{
			// OrderChargesDateText is the label for the charge expiration date. It is translated
			// before the charges are queried.
			string sResult = GeneralProperties.gsGetGeneralProperty(oClientInfo, "OrderChargesDateText");
			//Return "", if string not set
			if (sResult.bIsNullOrEmpty()) { return ""; }

			// Translate text
			sResult = Dictionary.gsTranslateUserLanguage(oClientInfo, sResult, sLanguage);

			// check for charges
			Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "c.ExpirationDate",
				"tdDimensionCombinations dc " +
				" INNER JOIN tdDimensions d ON dc.DimensionID=d.DimensionID " +
				" INNER JOIN tdCharges c ON dc.DimensionValueID=c.ChargeID",
				"dc.VariantID=" + lVariantID + " AND d.DimensionType=3 ");

			// if charge found...
			while (!rs.EOF)
			{
				// Rows without a valid date are skipped. The first usable date is returned as "
				// label date", with a leading space for appending after the description.
				if (DataTypeFunctions.gbDate(rs.get_Item(0).dtValue) == true)
					return " " + sResult + " " + rs.get_Item(0).dtValue.ToShortDateString();
				rs.MoveNext();
			}
			return "";
		}

		/// <summary>
		/// Returns true only when the position has a product, that product has
		/// ReplaceTextPlaceholders set, and PosText contains a "[" followed later by a "]".
		/// </summary>
		static public bool gbHasPosTextPlaceholders(ClientInfo oClientInfo, PurchaseOrder oOrder, PurchaseOrderPos oPos)
		{
			int lProID = oPos.oMember.get_lProp("ProductID");

			if (lProID == 0)
			{
				return false;
			}
			else
			{
				bool bReplace = DataMethods.gbGetDBValue(oClientInfo, "ReplaceTextPlaceholders", "tdProducts", "ProductID=" + lProID);
				if (!bReplace) { return false; }
				else
				{
					string sText = oPos.oMember.get_sProp("PosText", "");
					int lPos1 = StringFunctions.InStr(-1, sText, "[", false);
					if (lPos1 < 1) return false;
					else
					{
						// The search for "]" starts at the position of "[", so a "]" that comes
						// only before the bracket does not count.
						int lPos2 = StringFunctions.InStr(lPos1, sText, "]", false);
						if (lPos2 < 1) return false;
						else return true;
					}
                }
            }
        }

        /// <summary>
        /// Collects the distinct names written between square brackets in the order they first
        /// appear. Example: "[Name] on [Date] for [Name]" gives Name and Date. Empty brackets are
        /// skipped, and a bracket that is never closed contributes nothing.
        /// </summary>
        static public string[] gasGetTextPlaceholders(ClientInfo oClientInfo, string sText)
        {
            string[] aResult;
            string sList = "";
            string sNext = "";
            string sChar = "";
            int I;
            bool bInside = false;

            aResult = new string[0];
            // Empty or null text returns an empty array.
            if (sText.bIsNullOrEmpty()) { return aResult; }
            int lLength = StringFunctions.Len(sText);

            for (I = 1; I <= lLength; I++)
            {
                // Reads one character at a time with a 1-based index. Inside a bracket only "]" is
                // special, so a nested "[" becomes part of the name.
                sChar = StringFunctions.Mid(sText, I, 1);

                if (bInside)
                {
                    if (sChar == "]")
                    {
                        // Wrapping both the list and the candidate in ";" matches whole entries
                        // only, so "Nam" is not treated as a duplicate of "Name".
                        if (sNext.bIsNotNullOrEmpty() && StringFunctions.InStr(-1, ";" + sList + ";", ";" + sNext + ";", true) == 0)
                        {
                            if (sList.bIsNotNullOrEmpty()) sList += ";";
                            sList += sNext;
                        }
                        bInside = false;
                    }
                    else sNext += sChar;
                }
                else
                {
                    if (sChar == "[")
                    {
                        bInside = true;
                        sNext = "";
                    }
                }
            }

            // The distinct names are kept as a ";"-separated string and split into the result
            // array at the end.
            aResult = StringFunctions.Split(sList, ";");

            return aResult;
        }

		/// <summary>
		/// Get the combinations text for a product position
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="oOrder"></param>
		/// <param name="oPos"></param>
		/// <param name="lShowMode"></param>
		/// <returns>Combinations or empty string</returns>
		static public string gsGetCombinationsText(ClientInfo oClientInfo, PurchaseOrder oPurchaseOrder, PurchaseOrderPos oPurchaseOrderPos, int lShowMode = -1)
		{
			var variantId = 0;
			Collection oEventData = new Collection();
			string sEventResult = "";
			oEventData.Add(oPurchaseOrder, "PurchaseOrder");
			oEventData.Add(oPurchaseOrderPos, "PurchaseOrderPos");
			// A GetCombinationsText handler that returns false from the raise call cancels the
			// rendering, and its sEventResult is returned instead.
			if (SysEvents.gbRaiseBeforeEventObject(oClientInfo, "PurchaseOrderPos", "GetCombinationsText", DataTypeFunctions.gsCStr(lShowMode), oEventData, ref sEventResult) == false) { return sEventResult; }

			// Component lists are shown only for positions marked for external production, and
			// only when External_ShowComponentPositions is on.
			if (!oPurchaseOrderPos.oMember.get_bProp("ExternalProduction")) { return ""; }
			if (!GeneralProperties.gbGetGeneralProperty(oClientInfo, "External_ShowComponentPositions")) { return ""; }

			DynamicObject oCombinations = new DynamicObject();
			bool hideHeader = GeneralProperties.gbGetGeneralProperty(oClientInfo, "PurchaseOrderPrintHideCombHeader");
			oCombinations.set_Prop("PurchaseOrder", oPurchaseOrder);
			oCombinations.set_Prop("PurchaseOrderPos", oPurchaseOrderPos);
			oCombinations.set_Prop("ShowMode", lShowMode);
			oCombinations.set_Prop("HideHeader", hideHeader);

			// A GetCombinationsText2 handler receives the order, the position, the show mode and
			// the header flag. It can set CombinationsText to supply the result directly.
			SysEvents.gbRaiseBeforeEventObject(oClientInfo, "PurchaseOrderPos", "GetCombinationsText2", "", oCombinations);
			if (oCombinations.get_sProp("CombinationsText", "").bIsNotNullOrEmpty())
			{
				return oCombinations.get_sProp("CombinationsText", "");
			}

			hideHeader = oCombinations.get_bProp("HideHeader");
			Collection cols;
			int cntCols=0;
			if (oCombinations.bPropExists("AdditionalCols") && oCombinations.get_oProp("AdditionalCols") != null)
			{
				cols = (Collection)oCombinations.get_oProp("AdditionalCols");
				cntCols = cols.Count();
			}

			// Only product types flagged IsResourceList produce component output. Any other type
			// returns empty.
			if (DataMethods.gbDBExists(oClientInfo, "*", "tdProductTypes", "IsResourceList<>0 AND ProductTypeID=" +
				oPurchaseOrderPos.oMember.get_lProp("ProductType").ToString()))
			{
				if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "Purchase_DontShowCombinationParts")) return "";
				decimal cBaseQuantity;
				// Uses the VariantID of the first variant entry, or 0 when the position has no
				// variants.
				if(oPurchaseOrderPos.Variants.Count() > 0)
					variantId = ((PurchaseOrderPosVar)oPurchaseOrderPos.Variants[0]).oMember.get_lProp("VariantID");

				// With Purchase_ShowCombinationsBaseOne, the components are listed for a quantity
				// of 1 instead of the position's BaseQuantity.
				if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "Purchase_ShowCombinationsBaseOne"))
					cBaseQuantity = 1;
				else
					cBaseQuantity = oPurchaseOrderPos.oMember.get_cProp("BaseQuantity");

				// PPSOrderFunctions builds the component HTML from the position and product IDs,
				// the variant, the base quantity, the PPS order and the position's language.
				return PPSOrderFunctions.gsGetComponentPrintHTMLPurchase(oClientInfo,
					oPurchaseOrderPos.oMember.get_lProp("OrderPosID"),
					oPurchaseOrderPos.oMember.get_lProp("ProductID"), variantId,
					cBaseQuantity,
					oPurchaseOrderPos.oMember.get_lProp("PPSOrderID"),
					true,
					oPurchaseOrderPos.oMember.get_sProp("Language"));
				}
			else
			{
				return "";
			}
		}

		/// <summary>
		/// Get the payment cash discount info for a purchase order
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="oPurchaseOrder"></param>
		/// <returns></returns>
		static private string msGetCustomPaymentDiscountText(ClientInfo oClientInfo, PurchaseOrder oPurchaseOrder, PurchaseOrderPayment oPayment)
		{
			// Looks up CashDiscountPrintText by payment condition, order language and order type,
			// using a parameterized query.
			QueryParams qry = new QueryParams();
			qry.AddParam("ConditionID", oPayment.oMember.get_lProp("PaymentCondition"));
			qry.AddParam("LanguageID", oPurchaseOrder.oMember.get_sProp("Language", ""));
			qry.AddParam("PurchaseOrderType", oPurchaseOrder.oMember.get_lProp("OrderType"));

			string sTable = "tdPaymentConditionPrintTextsPO";
			string sWhere = "ConditionID=@ConditionID AND LanguageID=@LanguageID AND PurchaseOrderType=@PurchaseOrderType";

			string sResult = DataMethods.gsGetDBValuePQ(oClientInfo, "CashDiscountPrintText", sTable, sWhere, qry);
			if (sResult.bIsNullOrEmpty())
			{
				// If there is no text for the specific order type, the lookup is repeated with
				// PurchaseOrderType 0.
				qry.AddParam("PurchaseOrderType", 0);
				sResult = DataMethods.gsGetDBValuePQ(oClientInfo, "CashDiscountPrintText", sTable, sWhere, qry);
			}
			// An empty result makes the caller fall back to its generated discount lines.
			if (sResult.bIsNullOrEmpty()) { return ""; }

			DateTime dValuta = oPayment.oMember.get_dtProp("ValutaDate");
			string sUnit = oPurchaseOrder.oMember.get_sProp("CurrUnit");
			string sSign = DataMethods.gsGetDBValue(oClientInfo, "CurrSign", "tdCurrencies", "CurrUnit=" + sUnit.gs2Sql());
			decimal cSumGross = oPurchaseOrder.oMember.get_cProp("OrderSumGross");
			decimal cSumCashDiscountable = oPurchaseOrder.oMember.get_cProp("OrderSumCashDiscountable");
			// Amounts are formatted with the currency formatting and without the sign. $Betrag$
			// and $Wkz$ are further placeholders for the payment sum and the currency sign.
			sResult = StringFunctions.Replace(sResult, "$OrderSumGross$", Sys.Main.Currencies.gsCurrFormat(oClientInfo, cSumGross, sUnit));
			sResult = StringFunctions.Replace(sResult, "$OrderSumCashDiscountable$", Sys.Main.Currencies.gsCurrFormat(oClientInfo, cSumCashDiscountable, sUnit));
			sResult = StringFunctions.Replace(sResult, "$CurrUnit$", sUnit);
			sResult = StringFunctions.Replace(sResult, "$CurrSign$", sSign);
			sResult = StringFunctions.Replace(sResult, "$Betrag$", Sys.Main.Currencies.gsCurrFormat(oClientInfo, oPayment.oMember.get_cProp("PaymentSum"), sUnit));
			sResult = StringFunctions.Replace(sResult, "$Wkz$", sSign);

			decimal cPercentage;
			decimal cRounded;
			cPercentage = oPayment.oMember.get_cProp("CashDiscountPercent1");
			if (cSumGross == 0) { cRounded = 0; }
			else
			{
				// Same discount formula as in the payment renderer. Example: PaymentSum 500, gross
				// 500, discountable 500 and 3 % give 500 × 0.97 = 485 before cash rounding.
				cRounded = oPayment.oMember.get_cProp("PaymentSum") * (1 - cSumCashDiscountable / cSumGross * cPercentage / 100);
				cRounded = Sys.Main.Currencies.gcCurrRoundCash(oClientInfo, cRounded, sUnit);
			}

			sResult = StringFunctions.Replace(sResult, "$CashDiscountPercent1$", DataTypeFunctions.gsCStr(cPercentage));
			sResult = StringFunctions.Replace(sResult, "$CashDiscountDuration1$", oPayment.oMember.get_lProp("CashDiscountDuration1"));
			// Each discount date is ValutaDate plus that period's duration in days.
			sResult = StringFunctions.Replace(sResult, "$CashDiscountDate1$", DataTypeFunctions.DateAdd("d", oPayment.oMember.get_lProp("CashDiscountDuration1"), dValuta).ToShortDateString());
			sResult = StringFunctions.Replace(sResult, "$CashDiscountSum1$", Sys.Main.Currencies.gsCurrFormat(oClientInfo, cRounded, sUnit));

			// The second period is computed in the same way with CashDiscountPercent2, even when
			// that percent is zero.
			cPercentage = oPayment.oMember.get_cProp("CashDiscountPercent2");
			if (cSumGross == 0) { cRounded = 0; }
			else
			{
				cRounded = oPayment.oMember.get_cProp("PaymentSum") * (1 - cSumCashDiscountable / cSumGross * cPercentage / 100);
				cRounded = Sys.Main.Currencies.gcCurrRoundCash(oClientInfo, cRounded, sUnit);
			}

			sResult = StringFunctions.Replace(sResult, "$CashDiscountPercent2$", DataTypeFunctions.gsCStr(cPercentage));
			sResult = StringFunctions.Replace(sResult, "$CashDiscountDuration2$", oPayment.oMember.get_lProp("CashDiscountDuration2"));
			sResult = StringFunctions.Replace(sResult, "$CashDiscountDate2$", DataTypeFunctions.DateAdd("d", oPayment.oMember.get_lProp("CashDiscountDuration2"), dValuta).ToShortDateString());
			sResult = StringFunctions.Replace(sResult, "$CashDiscountSum2$", Sys.Main.Currencies.gsCurrFormat(oClientInfo, cRounded, sUnit));

			sResult = StringFunctions.Replace(sResult, "$PaymentTarget$", oPayment.oMember.get_lProp("PaymentTarget"));
			// The payment target date is ValutaDate plus the PaymentTarget days.
			sResult = StringFunctions.Replace(sResult, "$PaymentTargetDate$", DataTypeFunctions.DateAdd("d", oPayment.oMember.get_lProp("PaymentTarget"), dValuta).ToShortDateString());

			return sResult;
		}
		#endregion
	}
}
