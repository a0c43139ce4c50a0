/*
 * Validates a sales order against its order type before processing, running checks in a fixed
 * order and stopping at the first failure. Each failure appends a translated line to the order's
 * "Message" property and returns false, so callers read the reason from the order itself. Some
 * checks also change the order: variant quantities are made positive, a missing bank account is
 * filled in from the customer's default bank, and address IDs are cleared when all their address
 * fields are empty. Two system events let other code skip the alternative-position check or
 * override the final result. mbCheckCharges is the helper that rejects positions whose variants
 * point at a delivery-locked charge.
 */
using System.Collections.Generic;
using System.Linq;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Sales.Orders;

namespace dorrador.BusinessTasks.Sales.Orders
{
	public partial class SalesOrderMethodsT
	{
		/// <summary>
		/// Returns true only when every enabled check passes; bNewOrder only changes the wording of
		/// the missing-payment message, and oType supplies the flags (offer, stock movement,
		/// financials, state output) that decide which checks run.
		/// </summary>
		private static bool mbValidateOrder(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderType oType, bool bNewOrder)
		{
			// Only assigned and never returned; the method returns literal values on every path.
			bool bValidateOrder = false;
			// These two strings collect "PosNumber - ProductNumber" lines across all positions, so
			// one failure reports every mismatched position instead of only the first.
			string sMessageVariants = "";
			string sMessageSerialNumbers = "";

			// The rate check runs only when no rate is set and the order does not carry
			// NoRateValidate; Currencies then decides, from currency unit and booking period,
			// whether a rate is required at all.
			if (oSalesOrder.oMember.get_dProp("CurrRate", 0.0) == 0.0 && !oSalesOrder.oMember.get_bProp("NoRateValidate"))
			{
				if (Currencies.gbRateNeeded(oClientInfo, oSalesOrder.oMember.get_sProp("CurrUnit"), oSalesOrder.oMember.get_lProp("BookingPeriod")))
				{
					oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message") + Dictionary.gsTranslate(oClientInfo, "Kein Währungskurs angegeben.") + StringFunctions.vbCrLf());
					return false;
				}
			}

			// At least one payment condition is required; for an existing order a second line
			// points the user to the order details dialog.
			if (oSalesOrder.Payments.lCount() < 1)
			{
				string sMessage = oSalesOrder.oMember.get_sProp("Message") + Dictionary.gsTranslate(oClientInfo, "Keine Zahlungskonditionen angegeben.") + StringFunctions.vbCrLf();
				if (!bNewOrder)
					sMessage += StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, "Bitte gehen Sie über \"Beleg/Details\", um eine Zahlungskondition für diesen Beleg auszuwählen.") + StringFunctions.vbCrLf();
				oSalesOrder.oMember.set_Prop("Message", sMessage);
				return false;
			}

			// Bank data is only checked for types with the financials flag, and only for payments
			// whose collection type has HasBankAccount set in tdCollectionTypes.
			if (oType.lFincancials != 0)
			{
				string sBankAccountCheck;
				foreach (SalesOrderPayment oSalesOrderPayment in oSalesOrder.Payments)
				{
					sBankAccountCheck = oSalesOrderPayment.oMember.get_sProp("CollectionType");
					if (DataMethods.gbGetDBValue(oClientInfo, "HasBankAccount", "tdCollectionTypes", "CollectionTypeID=" + DataTools.gsStr2Sql(sBankAccountCheck), false, PublicEnums.wfEnumDataSources.wfDataSourceData))
					{
						if (oSalesOrderPayment.oMember.get_lProp("BankDataID") == 0)
						{
							// The bank account belongs to the invoice recipient: InvoiceTo when
							// set, otherwise CustomerID. Example: CustomerID 100 with InvoiceTo
							// 250 looks up tdBankData rows with CustomerID=250.
							int lRecipientID = oSalesOrder.oMember.get_lProp("CustomerID");

							if (oSalesOrder.oMember.get_lProp("InvoiceTo") != 0)
								lRecipientID = oSalesOrder.oMember.get_lProp("InvoiceTo");

							// The lookup writes the first row ordered by DefaultBank into the
							// payment, so a missing ID is filled in as a side effect; 0 comes back
							// when the recipient has no bank data.
							oSalesOrderPayment.oMember.set_Prop("BankDataID", DataMethods.glGetDBValue(oClientInfo, "BankDataID", "tdBankData", "CustomerID=" + lRecipientID + " ORDER BY DefaultBank", 0, PublicEnums.wfEnumDataSources.wfDataSourceData));

							if (oSalesOrderPayment.oMember.get_lProp("BankDataID") == 0)
							{
								oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message") + Dictionary.gsTranslate(oClientInfo, "Für diese Zahlungskondition ist eine Bankverbindung erforderlich.") + StringFunctions.vbCrLf());
								return false;
							}
						}
					}
				}
			}

			// Non-offer types may not contain alternative positions (PosType 3) that are not
			// deleted; a before-event subscriber can set SkipCheck on the passed object, which
			// carries the order and its type, to bypass this.
			if (!oType.bIsOffer)
			{
				DynamicObject oAlternativPosCheck = new DynamicObject();
				oAlternativPosCheck.set_Prop("Order", oSalesOrder);
				oAlternativPosCheck.set_Prop("Type", oType);
				SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderMethodsT", "CheckAlternativePos", "", oAlternativPosCheck);

				if (!oAlternativPosCheck.get_bProp("SkipCheck"))
				{
					foreach (SalesOrderPos oPos in oSalesOrder.Positions)
					{
						if (oPos.oMember.get_lProp("PosType") == 3 && oPos.oMember.get_lProp("PosDeleted") == 0)
						{
							oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message") + Dictionary.gsTranslate(oClientInfo, "Alternativpositionen können bei dieser Belegart nicht angegeben werden.") + StringFunctions.vbCrLf());
							return false;
						}
					}
				}
			}

			// Any nonzero lWarehouseStock counts as a stock movement here; its sign and value
			// matter further down (negative triggers the charge check, an absolute value of 2
			// requires a consignment warehouse).
			bool bWarehouseStock = oType.lWarehouseStock != 0;

			// Positions are skipped when they carry NoVariantCheck, are deleted, or have PosType 3
			// or higher.
			foreach (SalesOrderPos oPos in oSalesOrder.Positions)
			{
				if (!oPos.oMember.get_bProp("NoVariantCheck") && oPos.oMember.get_lProp("PosType") < 3 && oPos.oMember.get_lProp("PosDeleted") == 0)
				{
					if (bWarehouseStock)
					{
						if (oPos.oMember.get_lProp("HasVariants") != 0) //Artikel mit Varianten?
						{
							// Example: a position with BaseQuantity -5 and variants 2 and -3
							// stores the variants as 2 and 3, sums to 5 and matches; variants 2
							// and 2 sum to 4 and the position is listed.
							decimal cVarianzAnzahl = 0;
							foreach (SalesOrderPosVar oVar in oPos.Variants)
							{
								//Verkaufsmengen aus Sicherheitsgründen immer positiv:
								oVar.oMember.set_Prop("BaseQuantity", DataTypeFunctions.Abs(oVar.oMember.get_cProp("BaseQuantity")));
								oVar.oMember.set_Prop("Quantity", DataTypeFunctions.Abs(oVar.oMember.get_cProp("Quantity")));
								cVarianzAnzahl = cVarianzAnzahl + oVar.oMember.get_cProp("BaseQuantity");
							}

							if (cVarianzAnzahl != DataTypeFunctions.Abs(oPos.oMember.get_cProp("BaseQuantity")))
								sMessageVariants = sMessageVariants + oPos.oMember.get_sProp("PosNumber") + " - " + oPos.oMember.get_sProp("ProductNumber") + StringFunctions.vbCrLf();

							// A negative lWarehouseStock additionally rejects locked charges;
							// mbCheckCharges writes its own message, so this returns at once
							// without the collected lists.
							if (oType.lWarehouseStock < 0)
							{
								if (!mbCheckCharges(oClientInfo, oSalesOrder, oPos))
								{
									return false;
								}
							}
						}
						// Runs independently of the variant block above, so one position can fail
						// both checks; here the number of serial numbers, not the variant
						// quantity, must equal the position quantity. Example: quantity 3 with 2
						// serial numbers is listed.
						if (oPos.oMember.get_lProp("HasSerialNumbers") != 0) //Artikel mit SNR?
						{
							decimal cVarianzAnzahl = 0;
							foreach (SalesOrderPosVar oVar in oPos.Variants)
							{
								//Verkaufsmengen aus Sicherheitsgründen immer positiv:
								oVar.oMember.set_Prop("BaseQuantity", DataTypeFunctions.Abs(oVar.oMember.get_cProp("BaseQuantity")));
								oVar.oMember.set_Prop("Quantity", DataTypeFunctions.Abs(oVar.oMember.get_cProp("Quantity")));
								cVarianzAnzahl = cVarianzAnzahl + oVar.SerialNumbers.Count();
							}

							if (cVarianzAnzahl != DataTypeFunctions.Abs(oPos.oMember.get_cProp("BaseQuantity")))
								sMessageSerialNumbers = sMessageSerialNumbers + oPos.oMember.get_sProp("PosNumber") + " - " + oPos.oMember.get_sProp("ProductNumber") + StringFunctions.vbCrLf();
						}
					}
					else //kein Lagerausgang
					{
						// Without stock movement, main variants must still match the quantity
						// exactly, while optional variants (the else branch) are only checked once
						// any have been entered.
						if (oPos.oMember.get_lProp("HasMainVariants") != 0) //Artikel mit Hauptvariante?
						{
							decimal cVarianzAnzahl = 0;
							foreach (SalesOrderPosVar oVar in oPos.Variants)
							{
								//Verkaufsmengen aus Sicherheitsgründen immer positiv:
								oVar.oMember.set_Prop("BaseQuantity", DataTypeFunctions.Abs(oVar.oMember.get_cProp("BaseQuantity")));
								oVar.oMember.set_Prop("Quantity", DataTypeFunctions.Abs(oVar.oMember.get_cProp("Quantity")));
								cVarianzAnzahl = cVarianzAnzahl + oVar.oMember.get_cProp("BaseQuantity");
							}

							if (cVarianzAnzahl != DataTypeFunctions.Abs(oPos.oMember.get_cProp("BaseQuantity")))
								sMessageVariants = sMessageVariants + oPos.oMember.get_sProp("PosNumber") + " - " + oPos.oMember.get_sProp("ProductNumber") + StringFunctions.vbCrLf();
						}
						else if (oPos.oMember.get_lProp("HasVariants") != 0) //Artikel mit optionalen Varianten?
						{
							decimal cVarianzAnzahl = 0;
							foreach (SalesOrderPosVar oVar in oPos.Variants)
							{
								//Verkaufsmengen aus Sicherheitsgründen immer positiv:
								oVar.oMember.set_Prop("BaseQuantity", DataTypeFunctions.Abs(oVar.oMember.get_cProp("BaseQuantity")));
								oVar.oMember.set_Prop("Quantity", DataTypeFunctions.Abs(oVar.oMember.get_cProp("Quantity")));
								cVarianzAnzahl = cVarianzAnzahl + oVar.oMember.get_cProp("BaseQuantity");
							}

							// A sum of 0 means no variants were assigned and is accepted. Example:
							// quantity 4 with variants summing 0 passes; summing 1 is listed.
							if (cVarianzAnzahl != 0 && cVarianzAnzahl != DataTypeFunctions.Abs(oPos.oMember.get_cProp("BaseQuantity")))
								sMessageVariants = sMessageVariants + oPos.oMember.get_sProp("PosNumber") + " - " + oPos.oMember.get_sProp("ProductNumber") + StringFunctions.vbCrLf();
						}
						if (oPos.oMember.get_lProp("HasSerialNumbers") != 0) //Artikel mit SNR?
						{
							decimal cVarianzAnzahl = 0;
							foreach (SalesOrderPosVar oVar in oPos.Variants)
							{
								//Verkaufsmengen aus Sicherheitsgründen immer positiv:
								oVar.oMember.set_Prop("BaseQuantity", DataTypeFunctions.Abs(oVar.oMember.get_cProp("BaseQuantity")));
								oVar.oMember.set_Prop("Quantity", DataTypeFunctions.Abs(oVar.oMember.get_cProp("Quantity")));
								cVarianzAnzahl = cVarianzAnzahl + oVar.SerialNumbers.Count();
							}

							// Same lenient rule as optional variants: no serial numbers at all
							// passes, a partial count is listed.
							if (cVarianzAnzahl != 0 && cVarianzAnzahl != DataTypeFunctions.Abs(oPos.oMember.get_cProp("BaseQuantity")))
								sMessageSerialNumbers = sMessageSerialNumbers + oPos.oMember.get_sProp("PosNumber") + " - " + oPos.oMember.get_sProp("ProductNumber") + StringFunctions.vbCrLf();
						}
					}

					if (oPos.oMember.get_lProp("CombinationsMark") == 1)
					{
						// Combination positions are checked by mValidateOrderCombinationVariants,
						// which appends to the same two message lists through ref.
						mValidateOrderCombinationVariants(oPos, oPos.Combinations, bWarehouseStock, ref sMessageVariants, ref sMessageSerialNumbers);
					}
				}
			}

			// Only one list is reported: variant problems take precedence, serial numbers follow,
			// and the consignment warehouse check runs only when both lists are empty.
			if (sMessageVariants.bIsNotNullOrEmpty())
			{
				oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message") + Dictionary.gsTranslate(oClientInfo, "Unvollständige Varianten/Chargen-Definitionen:") + StringFunctions.vbCrLf() + sMessageVariants);
				return false;
			}
			else if (sMessageSerialNumbers.bIsNotNullOrEmpty())
			{
				oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message") + Dictionary.gsTranslate(oClientInfo, "Unvollständige Seriennummnern:") + StringFunctions.vbCrLf() + sMessageSerialNumbers);
				return false;
			}
			else if (DataTypeFunctions.Abs(oType.lWarehouseStock) == 2 && oSalesOrder.oMember.get_lProp("ConsignmentWarehouse") == 0)
			{
				oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message") + Dictionary.gsTranslate(oClientInfo, "Kein Konsignationslager angegeben.") + StringFunctions.vbCrLf());
				return false;
			}

			// The permission rule is checked against the net amount. Example: OrderSumGross 119
			// and TaxSum 19 checks 100 against "SalesOrderSum".
			decimal cAuftragssumme = oSalesOrder.oMember.get_cProp("OrderSumGross") - oSalesOrder.oMember.get_cProp("TaxSum");

			if (!dorrador.Sys.Permissions.Permissions.gbCheckRulePermission(oClientInfo, "SalesOrderSum", cAuftragssumme, ""))
			{
				oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message") + Dictionary.gsTranslate(oClientInfo, "Sie haben nicht die Berechtigung, einen Beleg mit diesem Betrag zu verarbeiten.") + StringFunctions.vbCrLf());
				return false;
			}

			// The fiscal year is read from the first four characters of the BookingPeriod text;
			// when the result is not positive the year write permission is not checked.
			int iYear = DataTypeFunctions.glCInt(StringFunctions.Left(oSalesOrder.oMember.get_sProp("BookingPeriod"), 4));

			if (iYear > 0)
			{
				if (!dorrador.Sys.Permissions.Permissions.gbCheckYearPermissionWrite(oClientInfo, iYear, ""))
				{
					oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message") + Dictionary.gsTranslate(oClientInfo, "Sie haben nicht die Berechtigung, Belege in diesem Geschäftsjahr zu verarbeiten.") + StringFunctions.vbCrLf());
					return false;
				}
			}

			//Prüfung auf gesperrte Buchungsperiode
			bool bCheckLockedPeriod = oType.lStateOutput != 0 || oType.lWarehouseStock != 0 || oType.lFincancials != 0; //Das Finanzkennzeichen im Vertrieb ist definiert als getätigtes, nicht als geplantes Geschäft

			// For types with the state-output flag set to 1, a general property can allow changes
			// in locked periods, which turns the check off.
			if (bCheckLockedPeriod)
			{
				if (oType.lStateOutput == 1)
					bCheckLockedPeriod = !GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrders_ChangeOrdersInLockedPeriods", false, 0, 0);


				var sPropAllowedOrderTypes = GeneralProperties.gsGetGeneralProperty(oClientInfo, "AllowedSalesOrderTypesInLockedPeriods");

				if (sPropAllowedOrderTypes.bIsNotNullOrEmpty())
				{
					// Wrapping the semicolon-separated list makes matches whole entries only.
					// Example: "3;12" becomes ";3;12;", which contains ";12;" but not ";2;", so
					// order type 2 is not exempted by the 12.
					sPropAllowedOrderTypes = ";" + sPropAllowedOrderTypes + ";";

					if (sPropAllowedOrderTypes.Contains(";" + oType.lOrderType.ToString() + ";")) //steht die Belegart des Auftrags in dem Liste drin?
						bCheckLockedPeriod = false;
				}
			}

			// Period.gbPeriodLocked receives BookingPeriod as a number, unlike the year extraction
			// above, which reads it as text.
			if (bCheckLockedPeriod && Period.gbPeriodLocked(oClientInfo, oSalesOrder.oMember.get_lProp("BookingPeriod")))
			{
				oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message") + Dictionary.gsTranslate(oClientInfo, "Die Buchungsperiode ist gesperrt.") + StringFunctions.vbCrLf());
				return false;
			}

			// Both bounds come from the booking period; the second call passes true and is used as
			// the end bound when compared with BookingDate.
			System.DateTime dtAnfang = Period.gdtPeriod2Date(oClientInfo, oSalesOrder.oMember.get_lProp("BookingPeriod"));
			System.DateTime dtEnde = Period.gdtPeriod2Date(oClientInfo, oSalesOrder.oMember.get_lProp("BookingPeriod"), true);
			if (dtAnfang < DataTypeFunctions.gdtDate(oSalesOrder.oMember.get_dtProp("BookingDate")) || dtEnde > oSalesOrder.oMember.get_dtProp("BookingDate"))
			{
				oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message") + Dictionary.gsTranslate(oClientInfo, "Für das Buchungsdatum konnte keine passende Buchungsperiode ermittelt werden. Bitte prüfen Sie die Eingabe oder legen ggf. das Geschäftsjahr an.") + StringFunctions.vbCrLf());
				return false;
			}

			#region Globale Eigenschaften
			if (oType.lStateOutput == 1) //wenn der Status 'herausgegeben' ist MÜSSEN Pflichtfelder gebundene AB gefüllt sein
			{
				//DeliveryDateExtern required?
				if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_DeliveryDateExternMandatory", false, 0, 0))
				{
					// The check uses DataTypeFunctions.gbDate, so an unset or invalid
					// DeliveryDateExtern is rejected, not just an empty one.
					if (!DataTypeFunctions.gbDate(oSalesOrder.oMember.get_dtProp("DeliveryDateExtern")))
					{
						oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message") + Dictionary.gsTranslate(oClientInfo, "Bitte füllen Sie in den Belegdetails das Feld \"Liefertermin für AB\".") + StringFunctions.vbCrLf());
						return false;
					}
				}
			}
			#endregion

			#region Infofelder
			//ReferenceText required?
			if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_MandatoryFieldReferenceText", false, 0, 0))
			{
				// Each mandatory info field below is guarded by its own general property,
				// defaulting to false, and the first missing field ends validation with its own
				// message.
				if (oSalesOrder.oMember.get_sProp("ReferenceText").bIsNullOrEmpty())
				{
					oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message") + Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie einen Betreff für den Beleg an.") + StringFunctions.vbCrLf());
					return false;
				}
			}

			//Lagerort bei einer der Position gefüllt?
			if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_MandatoryFieldWarehouse", false, 0, 0))
			{
				string sPositionen = "";
				// mbCheckPositionWarehouses fills sPositionen with the position numbers lacking a
				// warehouse, which are appended to the message.
				if (!mbCheckPositionWarehouses(oClientInfo, oSalesOrder, oType, ref sPositionen))
				{
					oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message") + Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie einen Lagerort für die Position / den Beleg an. Positionsnummer:") + " " + sPositionen + StringFunctions.vbCrLf());
					return false;
				}
			}

			//ReferenceSign required?
			if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_MandatoryFieldReferenceSign", false, 0, 0))
			{
				if (oSalesOrder.oMember.get_sProp("ReferenceSign").bIsNullOrEmpty())
				{
					oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message") + Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie einen Wert für das Feld 'Ihr Zeichen' in den Belegdetails an.") + StringFunctions.vbCrLf());
					return false;
				}
			}

			//ReferenceOrderNumber required?
			if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_MandatoryFieldReferenceOrderNumber", false, 0, 0))
			{
				if (oSalesOrder.oMember.get_sProp("ReferenceOrderNumber").bIsNullOrEmpty())
				{
					oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message") + Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie einen Wert für das Feld 'Ihr Beleg' in den Belegdetails an.") + StringFunctions.vbCrLf());
					return false;
				}
			}

			//ReferenceDate required?
			if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_MandatoryFieldReferenceDateText", false, 0, 0))
			{
				if (!DataTypeFunctions.gbDate(oSalesOrder.oMember.get_dtProp("ReferenceDate")))
				{
					oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message") + Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie einen gültigen Wert für das Feld 'Ihr Datum' in den Belegdetails an.") + StringFunctions.vbCrLf());
					return false;
				}
			}

			//ShipmentCondition required?
			if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_MandatoryFieldShipmentCondition", false, 0, 0))
			{
				if (oSalesOrder.oMember.get_sProp("ShipmentCondition").bIsNullOrEmpty())
				{
					oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message") + Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie einen Wert für das Feld 'Versandart' in den Belegdetails an.") + StringFunctions.vbCrLf());
					return false;
				}
			}

			//Representative required?
			if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_MandatoryFieldRepresentative", false, 0, 0))
			{
				if (oSalesOrder.oMember.get_lProp("RepresentativeID") == 0)
				{
					oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message") + Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie einen Wert für das Feld 'Vertreter' in den Belegdetails an.") + StringFunctions.vbCrLf());
					return false;
				}
			}
			#endregion

			#region Produktspezifische Eigenschaften
			// Product state checks only look at normal positions (PosType 1) that are not deleted;
			// offers use the offer-specific check.
			if (oType.bIsOffer)
			{
				foreach (SalesOrderPos oPos in oSalesOrder.Positions)
				{
					if (oPos.oMember.get_lProp("PosType") == 1 && oPos.oMember.get_lProp("PosDeleted") == 0) //Normal-Position?
					{
						if (!mbCheckProductStateOffer(oClientInfo, oSalesOrder, oPos, oPos.oMember.get_lProp("ProductID"), oPos.Combinations))
							return false;
					}
				}
			}

			// This check requires lStateOutput to equal exactly 1, so a value with further bits
			// set, such as 3, skips it.
			if (oType.lStateOutput == 1) //wenn der Status 'herausgegeben' ist MÜSSEN Pflichtfelder gebundene AB gefüllt sein
			{

				foreach (SalesOrderPos oPos in oSalesOrder.Positions)
				{
					if (oPos.oMember.get_lProp("PosType") == 1 && oPos.oMember.get_lProp("PosDeleted") == 0) //Normal-Position?
					{
						if (!mbCheckProductStateOrder(oClientInfo, oSalesOrder, oPos, oPos.oMember.get_lProp("ProductID"), oPos.Combinations))
							return false;
					}
				}
			}

			// Bit 2 of lStateOutput selects the delivery check. Example: 2 and 3 both run it, 1
			// does not.
			if (oType.lStateOutput > 0 && (oType.lStateOutput & 2) != 0)
			{
				foreach (SalesOrderPos oPos in oSalesOrder.Positions)
				{
					if (oPos.oMember.get_lProp("PosType") == 1 && oPos.oMember.get_lProp("PosDeleted") == 0) //Normal-Position?
					{
						if (!mbCheckProductStateDelivery(oClientInfo, oSalesOrder, oPos, oPos.oMember.get_lProp("ProductID"), oPos.Combinations))
							return false;
					}
				}
			}
			#endregion

			#region Adressverwaltung
			DynamicObject oOrder = oSalesOrder.oMember;

			// A payment or delivery address ID is cleared when all six of its name, street, postal
			// code and city fields are empty; this never fails validation.
			if (oOrder.get_lProp("PaymentAddressID") != 0)
			{
				if (oOrder.get_sProp("PAName1").bIsNullOrEmpty()
					&& oOrder.get_sProp("PAName2").bIsNullOrEmpty()
					&& oOrder.get_sProp("PAStreet").bIsNullOrEmpty()
					&& oOrder.get_sProp("PAStreet2").bIsNullOrEmpty()
					&& oOrder.get_sProp("PAPostalCode").bIsNullOrEmpty()
					&& oOrder.get_sProp("PACity").bIsNullOrEmpty())

					oOrder.set_Prop("PaymentAddressID", 0);
			}

			if (oOrder.get_lProp("DeliveryAddressID") != 0)
			{
				if (oOrder.get_sProp("SAName1").bIsNullOrEmpty()
					&& oOrder.get_sProp("SAName2").bIsNullOrEmpty()
					&& oOrder.get_sProp("SAStreet").bIsNullOrEmpty()
					&& oOrder.get_sProp("SAStreet2").bIsNullOrEmpty()
					&& oOrder.get_sProp("SAPostalCode").bIsNullOrEmpty()
					&& oOrder.get_sProp("SACity").bIsNullOrEmpty())

					oOrder.set_Prop("DeliveryAddressID", 0);
			}
			#endregion

			// When this property is enabled, at least one position must not be flagged as deleted;
			// the loop stops at the first such position.
			if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrdersOnlyProcessWithPos", false, 0, 0))
			{
				var bAnyPositionFound = false;
				foreach (SalesOrderPos oPos in oSalesOrder.Positions)
				{
					if (!oPos.oMember.get_bProp("PosDeleted"))
					{
						bAnyPositionFound = true;
						break;
					}
				}
				if (!bAnyPositionFound)
				{
					oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message") + Dictionary.gsTranslate(oClientInfo, "Dieser Beleg hat keine Positionen und kann daher nicht verarbeitet werden. (Administration/Grundlagen/Belegverarbeitung)") + StringFunctions.vbCrLf());
					return false;
				}
			}

			// Reached only when every built-in check passed; an after-event subscriber can set
			// Return on the passed object to make Result the final answer instead of true.
			DynamicObject oAdditionalCheck = new DynamicObject();
			oAdditionalCheck.set_Prop("Order", oSalesOrder);
			oAdditionalCheck.set_Prop("OrderType", oType);
			SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrder", "Validate", "", oAdditionalCheck);
			if (oAdditionalCheck.get_bProp("Return"))
				return oAdditionalCheck.get_bProp("Result");

			return true;

		}

		/// <summary>
		/// Returns false only when a variant of the position references a charge with DeliveryLock
		/// -1, writing the message itself; products without a charge dimension (DimensionType 3)
		/// pass immediately.
		/// </summary>
		private static bool mbCheckCharges(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oPos)
		{
			int lProductID = oPos.oMember.get_lProp("ProductID");
			if (!DataMethods.gbDBExists(oClientInfo, "d.DimensionID", "tdProductDimensions pd inner join tdDimensions d on pd.DimensionID=d.DimensionID", "d.DimensionType=3 AND pd.ProductID=" + lProductID, PublicEnums.wfEnumDataSources.wfDataSourceData))
			{
				//Kombination keine Chargen-Kombination
				return true;
			}

			string sCharge = "";
			string sMessageText = "";
			bool bChargeLocked = false;
			foreach (SalesOrderPosVar oVar in oPos.Variants)
			{
				int lVariantID = oVar.oMember.get_lProp("VariantID");

				// The charge label falls back from ChargeDescription to ChargeName to
				// ChargeNumber; only the first matching row of the first locked variant is used.
				Recordset oRS = DataMethods.grsGetDBRecordset(oClientInfo, "d.DimensionID, ISNULL(ISNULL(c.ChargeDescription,c.ChargeName),c.ChargeNumber) AS Charge, c.DeliveryLockText",
					"tdDimensionCombinations dc " +
						" INNER JOIN tdDimensions d ON dc.DimensionID=d.DimensionID " +
						" INNER JOIN tdCharges c ON dc.DimensionValueID=c.ChargeID ",
					"dc.VariantID=" + lVariantID + " AND d.DimensionType=3 AND c.DeliveryLock=-1", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
				if (!oRS.EOF)
				{
					// The loop stops at the first locked variant, so the message names only one
					// charge even when several are locked.
					bChargeLocked = true;
					sCharge = oRS["Charge"].sValue;
					sMessageText = oRS["DeliveryLockText"].sValue;
					break;
				}
			}

			if (!bChargeLocked)
				return true;

			// The message lists the position number, product number and Name1, followed by the
			// charge label and the lock text from tdCharges.
			oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message") + Dictionary.gsTranslate(oClientInfo, "Es ist eine gesperrte Charge enthalten:") + StringFunctions.vbCrLf()
				+ Dictionary.gsTranslate(oClientInfo, "Pos") + ": " + oPos.oMember.get_sProp("PosNumber") + " " + oPos.oMember.get_sProp("ProductNumber") + ", " + oPos.oMember.get_sProp("Name1") + StringFunctions.vbCrLf()
				+ sCharge + " " + sMessageText);

			return false;
		}
	}
}
