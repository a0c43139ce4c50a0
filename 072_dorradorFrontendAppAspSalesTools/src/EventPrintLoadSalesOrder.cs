/*
 * Adds prepayment text to a sales order after it is loaded for printing, but only for order types
 * whose Fincancials is -4 and when SalesPrePaymentTextPos is 1 or 2. Each position flagged 4
 * contributes a block built from a translated template, with amounts, currency, tax rate and
 * open-item data filled into $1–$7. A start text carrying totals adjusted by the prepayment sums
 * goes in front of these blocks, and an end text with the order's own totals follows them. The
 * result becomes a new text position or goes in front of the footer text.
 */
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using System;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.FrontendApp.AspSalesTools
{
	public class EventPrintLoadSalesOrder : ISysEvents2
	{
		#region ISysEvents2 Members
		/// <summary>
		/// Only OnAfter does any work; the other events are no-ops.
		/// </summary>
		public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg) { }
		public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg) { }
		public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
		{
			SalesOrder oSalesOrder;
			bool bSmartReport = false;

			// The SmartReport publisher passes a DynamicObject holding the order under "Order";
			// every other publisher passes the SalesOrder itself.
			if (sPublisher == "SmartReport_BusinessObject")
			{
				DynamicObject oBusinessObject = (DynamicObject)oParam;

				oSalesOrder = (SalesOrder)oBusinessObject.get_oProp("Order", null);
				bSmartReport = true;
			}
			else
			{
				oSalesOrder = (SalesOrder)oParam;
			}

			if (DataMethods.glGetDBValue(oClientInfo, "Fincancials", "tdSalesOrderTypes",
				"OrderType=" + oSalesOrder.oMember.get_lProp("OrderType", 0).ToString(), 0,
				PublicEnums.wfEnumDataSources.wfDataSourceData) != -4)
				// Anzahlungsrechnung
				return;

			int lPrePaymentTextPos;
			lPrePaymentTextPos = GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesPrePaymentTextPos",
				0, oSalesOrder.oMember.get_lProp("DivisionNr", 0));
			if (lPrePaymentTextPos != 1 && lPrePaymentTextPos != 2)
				return;

			string sLanguage;
			sLanguage = oSalesOrder.oMember.get_sProp("Language", "");

			string sTmpText;

			decimal
				cAmountGross,
				cAmountNet,
				cTax;
			decimal
				cAmountGrossSum,
				cAmountNetSum,
				cTaxSum;
			string
				sPrePayNumber;
			DateTime
				dtPrePayDate;
			cAmountGrossSum = 0;
			cAmountNetSum = 0;
			cTaxSum = 0;

			string sFullTextPos = "";
			bool bHasPrePayInvoice = false;

			int lTaxKey;

			foreach (SalesOrderPos oOrderPos in oSalesOrder.Positions)
			{
				// Flag 4 marks prepayment positions; the price is sign-inverted. With PriceType
				// set the price is gross and tax is taken out of it, otherwise it is net and tax
				// is added.
				if (oOrderPos.oMember.get_lProp("PositionFlags", 0) == 4)
				{
					lTaxKey = oOrderPos.oMember.get_lProp("TaxKey", 0);

					if (oSalesOrder.oMember.get_bProp("PriceType", false) == true)
					{
						cAmountGross = -oOrderPos.oMember.get_cProp("Price", 0.0m);
						cTax = Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cAmountGross, false);
						cAmountNet = cAmountGross - cTax;
					}
					else
					{
						cAmountNet = -oOrderPos.oMember.get_cProp("Price", 0.0m);
						cTax = Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cAmountNet, true);
						cAmountGross = cAmountNet + cTax;
					}

					// Each block starts with two line breaks. The placeholders are $1 net, $3 tax,
					// $2 gross, $4 currency sign, $5 tax rate, $6 open item number and $7 its
					// initial date.
					sFullTextPos += StringFunctions.vbCrLf();
					sFullTextPos += StringFunctions.vbCrLf();

					sFullTextPos += Dictionary.gsTranslateUserLanguage(oClientInfo, GeneralProperties.gsGetGeneralProperty(oClientInfo, "SalesPrePaymentPosText",
						"", oSalesOrder.oMember.get_lProp("DivisionNr", 0)), sLanguage);

					sFullTextPos = StringFunctions.Replace(sFullTextPos, "$1", DataTypeFunctions.gsFormatNumber(cAmountNet, 2), true);
					sFullTextPos = StringFunctions.Replace(sFullTextPos, "$3", DataTypeFunctions.gsFormatNumber(cTax, 2), true);
					sFullTextPos = StringFunctions.Replace(sFullTextPos, "$2", DataTypeFunctions.gsFormatNumber(cAmountGross, 2), true);
					sFullTextPos = StringFunctions.Replace(sFullTextPos, "$4", Currencies.gsGetCurrSign(oClientInfo, oSalesOrder.oMember.get_sProp("CurrUnit", "")), true);
					sFullTextPos = StringFunctions.Replace(sFullTextPos, "$5", Tax.gcGetTaxRate2(oClientInfo, lTaxKey).gsCStr(), true);

					sPrePayNumber = DataMethods.gsGetDBValue(oClientInfo, "OpenItemNr", "tdOpenItemsDebtMain", "OpenItemID=" + oOrderPos.oMember.get_lProp("PrePaymentOPId", 0).ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					sFullTextPos = StringFunctions.Replace(sFullTextPos, "$6", sPrePayNumber, true);

					// A missing open item yields DateTime(0) as its date.
					dtPrePayDate = DataMethods.gdtGetDBValue(oClientInfo, "InitialDate", "tdOpenItemsDebtMain", "OpenItemID=" + oOrderPos.oMember.get_lProp("PrePaymentOPId", 0).ToString(), new DateTime(0), PublicEnums.wfEnumDataSources.wfDataSourceData);
					sFullTextPos = StringFunctions.Replace(sFullTextPos, "$7", dtPrePayDate.ToShortDateString(), true);

					cAmountGrossSum += cAmountGross;
					cAmountNetSum += cAmountNet;
					cTaxSum += cTax;

					bHasPrePayInvoice = true;
				}
			}

			if (bHasPrePayInvoice == false)
				return;

			sTmpText = Dictionary.gsTranslateUserLanguage(oClientInfo, GeneralProperties.gsGetGeneralProperty(oClientInfo, "SalesPrePaymentStartText",
				"", oSalesOrder.oMember.get_lProp("DivisionNr", 0)), sLanguage);

			// The start text adds prepayment sums to the order totals: OrderSumGross 119, TaxSum
			// 19 and a prepaid net sum of 50 give $1 = 150.
			sTmpText = StringFunctions.Replace(sTmpText, "$1", DataTypeFunctions.gsFormatNumber(oSalesOrder.oMember.get_cProp("OrderSumGross", 0.0m) - oSalesOrder.oMember.get_cProp("TaxSum", 0.0m) + cAmountNetSum, 2), true);
			sTmpText = StringFunctions.Replace(sTmpText, "$3", DataTypeFunctions.gsFormatNumber(oSalesOrder.oMember.get_cProp("TaxSum", 0.0m) + cTaxSum, 2), true);
			sTmpText = StringFunctions.Replace(sTmpText, "$2", DataTypeFunctions.gsFormatNumber(oSalesOrder.oMember.get_cProp("OrderSumGross", 0.0m) + cAmountGrossSum, 2), true);
			sTmpText = StringFunctions.Replace(sTmpText, "$4", Currencies.gsGetCurrSign(oClientInfo, oSalesOrder.oMember.get_sProp("CurrUnit", "")), true);

			sFullTextPos = sTmpText + sFullTextPos;

			sFullTextPos += StringFunctions.vbCrLf();
			sFullTextPos += StringFunctions.vbCrLf();

			sTmpText = Dictionary.gsTranslateUserLanguage(oClientInfo, GeneralProperties.gsGetGeneralProperty(oClientInfo, "SalesPrePaymentEndText",
				"", oSalesOrder.oMember.get_lProp("DivisionNr", 0)), sLanguage);

			// The end text shows the order's own totals, without the prepayment sums.
			sTmpText = StringFunctions.Replace(sTmpText, "$1", DataTypeFunctions.gsFormatNumber(oSalesOrder.oMember.get_cProp("OrderSumGross", 0.0m) - oSalesOrder.oMember.get_cProp("TaxSum", 0.0m), 2), true);
			sTmpText = StringFunctions.Replace(sTmpText, "$3", DataTypeFunctions.gsFormatNumber(oSalesOrder.oMember.get_cProp("TaxSum", 0.0m), 2), true);
			sTmpText = StringFunctions.Replace(sTmpText, "$2", DataTypeFunctions.gsFormatNumber(oSalesOrder.oMember.get_cProp("OrderSumGross", 0.0m), 2), true);
			sTmpText = StringFunctions.Replace(sTmpText, "$4", Currencies.gsGetCurrSign(oClientInfo, oSalesOrder.oMember.get_sProp("CurrUnit", "")), true);

			sFullTextPos += sTmpText;

			// Setting 1 appends a text position. SmartReport output gets div-wrapped lines, other
			// output gets <br>. Setting 2 puts the text in front of the existing footer, separated
			// by a blank line.
			if (lPrePaymentTextPos == 1)
			{
				SalesOrderPos oTextOrderPos = new SalesOrderPos();
				oTextOrderPos = new SalesOrderPos();
				oTextOrderPos.gbNew(oClientInfo, BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText);

				if (bSmartReport)
				{
					sTmpText = sFullTextPos;

					// CRLF is replaced before bare LF, so both kinds of line break become div
					// boundaries.
					sTmpText = StringFunctions.Replace(sFullTextPos, StringFunctions.vbCrLf(), "&nbsp;</div><div>", true);
						sTmpText = StringFunctions.Replace(sTmpText, StringFunctions.vbLf(), "&nbsp;</div><div>", true);
					sTmpText = "<div>" + sTmpText + "</div>";

				}
				else
				{
					sTmpText = StringFunctions.Replace(sFullTextPos, StringFunctions.vbCrLf(), "<br>", true);
				}

				oTextOrderPos.oMember.set_Prop("PosText", sTmpText);
				oSalesOrder.Positions.bAdd(oTextOrderPos);
			}
			else if (lPrePaymentTextPos == 2)
				oSalesOrder.oMember.set_Prop("FooterText", sFullTextPos + StringFunctions.vbCrLf() + StringFunctions.vbCrLf() + oSalesOrder.oMember.get_sProp("FooterText", ""));
		}
		#endregion
	}
}
