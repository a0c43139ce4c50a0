/*
 * Exports sales and purchase documents, customer and supplier master data and open-item payments
 * as semicolon-separated text lines into Buchung.txt or Stamm.txt, then archives those files in
 * the database. The code needs a clsTransfer from goInitTransfer, which holds the per-division
 * settings, and an output stream opened by gbStartTransfer before any item is written through
 * gbProcessTransfer, gbTransferCustomer or gbTransferSupplier. Batch ID, transfer type and output
 * folder are kept in client values, so later batches append to the same folder and a final
 * gCloseTransfer(null) call can find and archive it. Document exports turn each tax line into
 * grouped booking positions and correct per-position rounding against the document's tax totals.
 */
using System;
using System.Collections.Generic;

using dorrador.BusinessTasks;
using dorrador.BusinessTasks.Purchase.Orders;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.Sys;
using dorrador.Sys.Data;
using dorrador.Sys.FileObjects;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.OpenItems.TransferAccounting.Asc
{
	/// <summary>
	/// ASCII variant of the transfer-accounting interface. Each public method takes the opaque
	/// transfer object that goInitTransfer returned and casts it back to clsTransfer, so any other
	/// object type fails at the cast.
	/// </summary>
	public class AccInterface : TransferAccounting.AccInterface
	{
		/// <summary>
		/// Reports the handled transfer types as a semicolon-separated list in sTypes. It never
		/// fails.
		/// </summary>
		public bool gbCheckTransferTypes(ClientInfo oClientInfo, ref string sTypes)
		{
			sTypes = "1;2;5;6;8;9";
			return true;
		}

		/// <summary>
		/// Reads which document or payment a transfer row refers to, then writes its booking lines.
		/// ItemType 1 goes to the sales export and 2 to the purchase export; 8 and 9 go to the
		/// payment export with bReceived true and false. Any other ItemType leaves bRet false. On
		/// success sExternalID receives the output file name.
		/// </summary>
		public bool gbProcessTransfer(ClientInfo oClientInfo, object oTransfer, int lTransferID, ref string sExternalID)
		{
			bool bRet = false;
			// Guards the cast below: without a transfer object the error is logged and false
			// returned.
			if (oTransfer == null)
			{
				oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Verarbeiten der Buchung: Schnittstelle nicht initialisiert"), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
				return false;
			}
			int lItemType;
			int lItemID;
			// lTransferID is concatenated into the filter; an unknown ID yields an empty recordset
			// and the error below.
			Recordset oRS = DataMethods.grsGetDBRecordset(oClientInfo, "ItemType,ItemID", "tdTransferAccounting", "TransferID=" + lTransferID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (oRS.EOF)
			{
				oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Verarbeiten der Buchung: TransferID ungültig"), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
				return false;
			}
			else
			{
				lItemType = oRS.get_Fields("ItemType").lValue;
				lItemID = oRS.get_Fields("ItemID").lValue;
				oRS.Close();
			}
			clsTransfer oTransferData = (clsTransfer)oTransfer;
			if (lItemType == 1)
				bRet = mbTransferSalesOrder(oClientInfo, oTransferData, lItemID, ref sExternalID);
			else if (lItemType == 2)
				bRet = mbTransferPurchaseOrder(oClientInfo, oTransferData, lItemID, ref sExternalID);
			else if (lItemType == 8)
				bRet = mbTransferPayment(oClientInfo, true, oTransferData, lItemID, ref sExternalID);
			else if (lItemType == 9)
				bRet = mbTransferPayment(oClientInfo, false, oTransferData, lItemID, ref sExternalID);
			return bRet;
		}

		/// <summary>
		/// Nothing is undone: lines already written to the text file stay, and the call always
		/// reports success.
		/// </summary>
		public bool gbUndoProcess(ClientInfo oClientInfo, object oTransfer, int lBatchItemID)
		{
			return true;
		}

		/// <summary>
		/// Has two roles. With a transfer object it closes that batch's stream. With null it
		/// archives every file in the folder stored in client values through mbStoreFiles, and logs
		/// an error if that returns false. The stream close should come before the null call, so
		/// the written text is on disk when mbStoreFiles reads it.
		/// </summary>
		public void gCloseTransfer(ClientInfo oClientInfo, object oTransfer)
		{
			if (oTransfer == null)
			{
				if (!mbStoreFiles(oClientInfo))
					oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Sichern der Ausgabedateien."), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
			}
			else
			{
				clsTransfer oTransferData = (clsTransfer)oTransfer;

				// The stream is null when gbStartTransfer stopped before or at file creation, so
				// there is nothing to close.
				if (!object.ReferenceEquals(oTransferData.oStream, null))
					oTransferData.oStream.Close();
			}
		}

		/// <summary>
		/// Creates the per-run state and loads every option for lDivisionNr from
		/// tdTransferAccountingSettings. Missing numeric settings read as 0 and so as false, and
		/// missing text settings as empty. An unconfigured division therefore exports net lines
		/// with separate tax lines, in internal currency, with the default date format and "." as
		/// decimal sign.
		/// </summary>
		public object goInitTransfer(ClientInfo oClientInfo, int lDivisionNr)
		{
			clsTransfer oTransfer = new clsTransfer();

			// lAppType is passed to the tax-key transformation lookups. The same value 6 is
			// written as ApplicationID when mbStoreFiles archives the files.
			oTransfer.lAppType = 6;
			oTransfer.lDivisionNr = lDivisionNr;
			oTransfer.bTaxAutomatic = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='TaxAutomatic' AND DivisionNr=" + lDivisionNr, 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
			oTransfer.bCashDiscountAutomatic = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='CashDiscountAutomatic' AND DivisionNr=" + lDivisionNr, 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
			oTransfer.bSplitCostCenters = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='SplitCostCenters' AND DivisionNr=" + lDivisionNr, 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
			oTransfer.bUseForeignCurrency = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='UseForeignCurrency' AND DivisionNr=" + lDivisionNr, 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
			oTransfer.bPaymentNoTaxKey = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='PaymentNoTaxKey' AND DivisionNr=" + lDivisionNr, 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
			oTransfer.bAddOrderDate = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='AddOrderDate' AND DivisionNr=" + lDivisionNr, 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
			oTransfer.bAddOPNumber = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='AddOPNumber' AND DivisionNr=" + lDivisionNr, 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
			oTransfer.sAsciiDateFormat = DataMethods.gsGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='AsciiDateFormat' AND DivisionNr=" + lDivisionNr, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			oTransfer.sBookingTextSales = DataMethods.gsGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='BookingTextSales' AND DivisionNr=" + lDivisionNr, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			oTransfer.sBookingTextPurchase = DataMethods.gsGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='BookingTextPurchase' AND DivisionNr=" + lDivisionNr, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			// Unlike the other flags this one is read with gbGetDBValue and a false default. When
			// set, positions with no revenue code at all fall back to the default account instead
			// of the account template.
			oTransfer.bUseDefaultAccountOnEmptyRevenueCodes = DataMethods.gbGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='UseDefaultAccountOnEmptyRevenueCodes' AND DivisionNr=" + lDivisionNr, false, PublicEnums.wfEnumDataSources.wfDataSourceData);
			oTransfer.bAddPaymentCond = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='AddPaymentCond' AND DivisionNr=" + lDivisionNr, 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
			oTransfer.sDecimalSign = DataMethods.gsGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='DecimalSign' AND DivisionNr=" + lDivisionNr, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			return oTransfer;
		}

		/// <summary>
		/// Prepares output for one batch. The batch ID, the transfer type and, on the first batch,
		/// the output folder are saved as client values, because later batches and the final
		/// gCloseTransfer(null) read them from there rather than from this object. Returns false
		/// with an error logged when the folder, the dates or the file cannot be set up.
		/// </summary>
		public bool gbStartTransfer(ClientInfo oClientInfo, object oTransfer, DynamicObject oProperties, bool bFirstBatch)
		{
			int lTransferType;
			DateTime dtDateFrom, dtDateTo;
			string sFileName;
			clsTransfer oTransferData = (clsTransfer)oTransfer;
			lTransferType = oProperties.get_lProp("TransferType", 0);
			oTransferData.lTransferType = lTransferType;
			oTransferData.lBatchID = oProperties.get_lProp("BatchID", 0);
			ClientValues.gbSetClientValue(oClientInfo, "TransferAccountingAscii_BatchID", oTransferData.lBatchID);
			ClientValues.gbSetClientValue(oClientInfo, "TransferAccountingAscii_TransferType", lTransferType);
			// Only the first batch creates a folder. Later batches reuse the stored path, so all
			// batches of one run land in one folder and are archived together.
			if (bFirstBatch)
			{
				oTransferData.sFilePath = msGetFilePath(oClientInfo, oTransferData, oProperties);
				ClientValues.gbSetClientValue(oClientInfo, "TransferAccountingAscii_FilePath", oTransferData.sFilePath);
			}
			else
				oTransferData.sFilePath = ClientValues.gsGetClientValue(oClientInfo, "TransferAccountingAscii_FilePath", "");
			// An empty path means msGetFilePath failed and logged why, or no earlier first batch
			// stored one; nothing can be written then.
			if (oTransferData.sFilePath.bIsNullOrEmpty())
				return false;
			// Types 1 and 2 are postings and take their date range from the properties. Master
			// data uses the booking date and goes to Stamm.txt; payments (8, 9) use the booking
			// date too but go to Buchung.txt.
			if (lTransferType == 1 || lTransferType == 2)
			{
				dtDateFrom = oProperties.get_dtProp("DateFrom", new DateTime());
				dtDateTo = oProperties.get_dtProp("DateTo", new DateTime());
				sFileName = "Buchung.txt";
			}
			else
			{
				dtDateFrom = oClientInfo.oClientProperties.dtBookingDate;
				dtDateTo = dtDateFrom;
				sFileName = (lTransferType == 8 || lTransferType == 9) ? "Buchung.txt" : "Stamm.txt";
			}
			// Both ends must be valid dates and lie in the same year. In the booking-date branch
			// both ends are the same value, so only validity matters there.
			if (!DataTypeFunctions.gbDate(dtDateFrom) || !DataTypeFunctions.gbDate(dtDateTo))
			{
				oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Keine gültige Datumsangabe."), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
				return false;
			}
			else if (!DataTypeFunctions.Year(dtDateFrom).Equals(DataTypeFunctions.Year(dtDateTo)))
			{
				oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Buchungs-Übergaben können nicht jahresübergreifend vorgenommen werden."), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
				return false;
			}
			// The first batch starts the file fresh; later batches append, so lines from earlier
			// batches stay in the same file.
			if (bFirstBatch)
				oTransferData.oStream = FileSystem.CreateTextFile(oTransferData.sFilePath + sFileName, true);
			else
				oTransferData.oStream = FileSystem.AppendTextFile(oTransferData.sFilePath + sFileName);
			if (object.ReferenceEquals(oTransferData.oStream, null))
			{
				oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Erzeugen der Ausgabedatei."), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
				return false;
			}
			return true;
		}

		/// <summary>
		/// Writes one master-data line for a customer: number, two name lines, country, postal
		/// code, city, street and EU VAT number, each ending in a semicolon, then CRLF. With no
		/// address row matching the join it logs an error and returns false. sExternalID is left
		/// unchanged.
		/// </summary>
		public bool gbTransferCustomer(ClientInfo oClientInfo, object oTransfer, int lCustomerID, ref string sExternalID)
		{
			Recordset oRS;
			FastString oString;
			clsTransfer oTransferData = (clsTransfer)oTransfer;
			oRS = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAddresses a INNER JOIN tdCustomers c ON a.AddressID=c.AddressID", "CustomerID=" + lCustomerID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (oRS.EOF)
			{
				oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln von Kunde") + " " + lCustomerID, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
				return false;
			}
			oString = new FastString();
			mbAppendItem(oClientInfo, oString, oRS.get_Fields("CustomerNumber").sValue);
			mbAppendItem(oClientInfo, oString, oRS.get_Fields("Name1").sValue);
			mbAppendItem(oClientInfo, oString, oRS.get_Fields("Name2").sValue);
			mbAppendItem(oClientInfo, oString, oRS.get_Fields("Country").sValue);
			mbAppendItem(oClientInfo, oString, oRS.get_Fields("PostalCode").sValue);
			mbAppendItem(oClientInfo, oString, oRS.get_Fields("City").sValue);
			mbAppendItem(oClientInfo, oString, oRS.get_Fields("Street").sValue);
			mbAppendItem(oClientInfo, oString, oRS.get_Fields("EUVATNumber").sValue);
			oString.bAppend(StringFunctions.vbCrLf());
			oTransferData.oStream.Write(oString.sString);
			return true;
		}

		/// <summary>
		/// Same layout as gbTransferCustomer, with the supplier number in the first field, read
		/// through the join of tdAddresses and tdSuppliers.
		/// </summary>
		public bool gbTransferSupplier(ClientInfo oClientInfo, object oTransfer, int lSupplierID, ref string sExternalID)
		{
			Recordset oRS;
			FastString oString;
			clsTransfer oTransferData = (clsTransfer)oTransfer;
			oRS = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAddresses a INNER JOIN tdSuppliers c ON a.AddressID=c.AddressID", "SupplierID=" + lSupplierID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (oRS.EOF)
			{
				oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln von Lieferant") + " " + lSupplierID, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
				return false;
			}
			oString = new FastString();
			mbAppendItem(oClientInfo, oString, oRS.get_Fields("SupplierNumber").sValue);
			mbAppendItem(oClientInfo, oString, oRS.get_Fields("Name1").sValue);
			mbAppendItem(oClientInfo, oString, oRS.get_Fields("Name2").sValue);
			mbAppendItem(oClientInfo, oString, oRS.get_Fields("Country").sValue);
			mbAppendItem(oClientInfo, oString, oRS.get_Fields("PostalCode").sValue);
			mbAppendItem(oClientInfo, oString, oRS.get_Fields("City").sValue);
			mbAppendItem(oClientInfo, oString, oRS.get_Fields("Street").sValue);
			mbAppendItem(oClientInfo, oString, oRS.get_Fields("EUVATNumber").sValue);
			oString.bAppend(StringFunctions.vbCrLf());
			oTransferData.oStream.Write(oString.sString);
			return true;
		}

		/// <summary>
		/// Returns no open-item data for any customer.
		/// </summary>
		public string gsXmlGetOpenItemsCust(dorrador.Sys.Data.ClientInfo oClientInfo, object oTransfer, int lCustomerID)
		{
			return "";
		}


		/// <summary>
		/// Writes one line per booking position of a sales document. The fixed part is twelve
		/// fields. Order date and open-item number follow only when non-empty, and six
		/// payment-condition fields only when bAddPaymentCond is set, so the column count varies
		/// with settings and data. If the positions cannot be built, nothing is written for this
		/// document and false is returned.
		/// </summary>
		private bool mbTransferSalesOrder(ClientInfo oClientInfo, clsTransfer oTransfer, int lOrderID, ref string sExternalID)
		{
			Collection colPos;
			FastString oString;
			sExternalID = "";
			colPos = mcolGetSalesOrderBookingPos(oClientInfo, oTransfer, lOrderID);
			if (colPos is null)
				return false;
			foreach (BookingPos oPos in colPos)
			{
				oString = new FastString();
				mbAppendItem(oClientInfo, oString, oPos.sDate);
				mbAppendItem(oClientInfo, oString, oPos.sOrderNumber);
				mbAppendItem(oClientInfo, oString, oPos.sText);
				mbAppendItem(oClientInfo, oString, oPos.sAccount);
				mbAppendItem(oClientInfo, oString, oPos.sAccount2);
				mbAppendItem(oClientInfo, oString, oPos.sTurnover);
				mbAppendItem(oClientInfo, oString, oPos.sCurrUnit);
				mbAppendItem(oClientInfo, oString, oPos.sTaxKey);
				mbAppendItem(oClientInfo, oString, oPos.sCostCenter);
				mbAppendItem(oClientInfo, oString, oPos.sCostObject);
				mbAppendItem(oClientInfo, oString, oPos.sCashDiscount);
				mbAppendItem(oClientInfo, oString, oPos.sDueDate);
				// sOrderDate and sOPNumber are only filled when bAddOrderDate or bAddOPNumber is
				// set, so these checks follow those settings. An empty value drops the column
				// instead of leaving an empty field.
				if (oPos.sOrderDate.bIsNotNullOrEmpty())
					mbAppendItem(oClientInfo, oString, oPos.sOrderDate);
				if (oPos.sOPNumber.bIsNotNullOrEmpty())
					mbAppendItem(oClientInfo, oString, oPos.sOPNumber);
				if (oTransfer.bAddPaymentCond)
				{
					mbAppendItem(oClientInfo, oString, oPos.sPaymentCondition);
					mbAppendItem(oClientInfo, oString, oPos.sCashDiscountPercent1);
					mbAppendItem(oClientInfo, oString, oPos.sCashDiscountPercent2);
					mbAppendItem(oClientInfo, oString, oPos.sCashDiscountDuration1);
					mbAppendItem(oClientInfo, oString, oPos.sCashDiscountDuration2);
					mbAppendItem(oClientInfo, oString, oPos.sPaymentTarget);
				}


				// The after-event runs before the line ending is added. Handlers can therefore
				// append further fields to the same line through the String property; the
				// BookingPos and Transfer objects are passed as well.
				DynamicObject oDynObject = new DynamicObject();
				oDynObject.set_Prop("OrderID", lOrderID);
				oDynObject.set_Prop("BookingPos", oPos);
				oDynObject.set_Prop("String", oString);
				oDynObject.set_Prop("Transfer", oTransfer);

				SysEvents.gbRaiseAfterEventObject(oClientInfo, "TransferAccountingASCII", "TransferSalesOrder", "", oDynObject);

				oString.bAppend(StringFunctions.vbCrLf());
				oTransfer.oStream.Write(oString.sString);
			}
			// Every line of this export goes to Buchung.txt, so that name is reported as the
			// external ID.
			sExternalID = "Buchung.txt";
			return true;
		}

		/// <summary>
		/// Purchase counterpart of mbTransferSalesOrder. It writes the same twelve fixed fields
		/// plus the optional order date and open-item number, but no payment-condition fields and
		/// no after-event.
		/// </summary>
		private bool mbTransferPurchaseOrder(ClientInfo oClientInfo, clsTransfer oTransfer, int lOrderID, ref string sExternalID)
		{
			Collection colPos;
			FastString oString;
			sExternalID = "";
			colPos = mcolGetPurchaseOrderBookingPos(oClientInfo, oTransfer, lOrderID);
			if (colPos is null)
				return false;
			foreach (BookingPos oPos in colPos)
			{
				oString = new FastString();
				mbAppendItem(oClientInfo, oString, oPos.sDate);
				mbAppendItem(oClientInfo, oString, oPos.sOrderNumber);
				mbAppendItem(oClientInfo, oString, oPos.sText);
				mbAppendItem(oClientInfo, oString, oPos.sAccount);
				mbAppendItem(oClientInfo, oString, oPos.sAccount2);
				mbAppendItem(oClientInfo, oString, oPos.sTurnover);
				mbAppendItem(oClientInfo, oString, oPos.sCurrUnit);
				mbAppendItem(oClientInfo, oString, oPos.sTaxKey);
				mbAppendItem(oClientInfo, oString, oPos.sCostCenter);
				mbAppendItem(oClientInfo, oString, oPos.sCostObject);
				mbAppendItem(oClientInfo, oString, oPos.sCashDiscount);
				mbAppendItem(oClientInfo, oString, oPos.sDueDate);
				if (oPos.sOrderDate.bIsNotNullOrEmpty())
					mbAppendItem(oClientInfo, oString, oPos.sOrderDate);
				if (oPos.sOPNumber.bIsNotNullOrEmpty())
					mbAppendItem(oClientInfo, oString, oPos.sOPNumber);
				oString.bAppend(StringFunctions.vbCrLf());
				oTransfer.oStream.Write(oString.sString);
			}
			sExternalID = "Buchung.txt";
			return true;
		}

		/// <summary>
		/// Builds the booking positions for one sales document. For each tax line it groups
		/// matching positions by revenue account and adds one line per group, with the customer as
		/// first account and the revenue account as second. Without bTaxAutomatic a separate line
		/// books the tax amount to the tax key's tax account. bStorno negates amounts and bCredit
		/// swaps the two accounts. Any failed lookup logs an error and returns null, so no partial
		/// collection is returned.
		/// </summary>
		private Collection mcolGetSalesOrderBookingPos(ClientInfo oClientInfo, clsTransfer oTransfer, int lOrderID)
		{
			SalesOrder oSalesOrder;
			BookingPos oPos;
			Collection colPos, colGroup;
			string sTurnover, sCurrUnit;
			DateTime dtDueDate;
			decimal cValue;
			int lTaxKeyTaxCode, lCounterAccountID;
			string sCounterAccount;
			bool bStorno = false, bCredit = false;
			oSalesOrder = new SalesOrder();
			if (!oSalesOrder.gbLoad(oClientInfo, lOrderID, false))
			{
				oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen des Belegs $1").Replace("$1", Convert.ToString(lOrderID)), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
				return null;
			}
			// The order type's Fincancials value sets bCredit for 1 and bStorno for 2. Values -3
			// and -4 only change the default text; anything else uses the plain invoice text.
			int lOrderType = DataMethods.glGetDBValue(oClientInfo, "Fincancials", "tdSalesOrderTypes", "OrderType=" + oSalesOrder.oMember.get_lProp("OrderType", 0), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
			string sText1;
			switch (lOrderType)
			{
				case 1:
					sText1 = Dictionary.gsTranslate(oClientInfo, "Gutschrift");
					bCredit = true;
					break;
				case 2:
					sText1 = Dictionary.gsTranslate(oClientInfo, "Stornorechnung");
					bStorno = true;
					break;
				case -3:
					sText1 = Dictionary.gsTranslate(oClientInfo, "Anzahlungsrechnung");
					break;
				case -4:
					sText1 = Dictionary.gsTranslate(oClientInfo, "Schlussrechnung");
					break;
				default:
					sText1 = Dictionary.gsTranslate(oClientInfo, "Ausgangsrechnung");
					break;

			}
			// The translated default text is kept so that a $1 placeholder in a configured booking
			// text can still insert it.
			string sText1Copy = sText1;
			if (oTransfer.sBookingTextSales.bIsNotNullOrEmpty())
			{
				sText1 = oTransfer.sBookingTextSales;
				// $10 and $11 are replaced before $1. Otherwise replacing $1 would also hit the
				// start of $10 and $11 and leave a stray digit behind: "$10" would become the
				// default text followed by "0".
				if (sText1.Contains("$10"))
				{
					// The project number is only looked up when the document has a project;
					// otherwise $10 becomes empty.
					sText1 = StringFunctions.Replace(sText1, "$10", oSalesOrder.oMember.get_lProp("ProjectID", 0) > 0 ? DataMethods.gsGetDBValue(oClientInfo, "ProjectNumber", "tdProjects", "ProjectID=" + oSalesOrder.oMember.get_lProp("ProjectID", 0), "", PublicEnums.wfEnumDataSources.wfDataSourceData) : string.Empty, true);
				}
				if (sText1.Contains("$11"))
				{
					sText1 = StringFunctions.Replace(sText1, "$11", oSalesOrder.oMember.get_sProp("PaymentRefInfo", ""), true);
				}

				sText1 = StringFunctions.Replace(sText1, "$1", sText1Copy, true);
				sText1 = StringFunctions.Replace(sText1, "$2", oSalesOrder.oMember.get_sProp("OrderNumber", ""), true);
				sText1 = StringFunctions.Replace(sText1, "$3", oSalesOrder.oMember.get_sProp("CustomerNumber", ""), true);
				sText1 = StringFunctions.Replace(sText1, "$4", oSalesOrder.oMember.get_sProp("Matchcode", ""), true);
				sText1 = StringFunctions.Replace(sText1, "$5", oSalesOrder.oMember.get_sProp("ReferenceText", ""), true);
				sText1 = StringFunctions.Replace(sText1, "$6", oSalesOrder.oMember.get_sProp("ReferenceOrderNumber", ""), true);
				sText1 = StringFunctions.Replace(sText1, "$7", oSalesOrder.oMember.get_sProp("MainReferenceNumber", ""), true);
				sText1 = StringFunctions.Replace(sText1, "$8", oSalesOrder.oMember.get_sProp("Name1", ""), true);
				sText1 = StringFunctions.Replace(sText1, "$9", oSalesOrder.oMember.get_sProp("Name2", ""), true);
			}
			// The text is cut to 50 characters after the placeholders are filled, so long values
			// are truncated, not rejected. Semicolons become commas because the semicolon
			// separates fields.
			sText1 = StringFunctions.Left(sText1, 50);
			sText1 = StringFunctions.Replace(sText1, ";", ",", true);
			colPos = new Collection();
			string sOrderNumber = oSalesOrder.oMember.get_sProp("OrderNumber", "");
			// sDate is shared by every position of the document. The booking date also drives the
			// tax-code lookup and the currency conversion below.
			DateTime dateField = oSalesOrder.oMember.get_dtProp("BookingDate", new DateTime(0L));
			string sDate = msFormatDate(dateField, oTransfer.sAsciiDateFormat);
			string sOrderDate = "";
			if (oTransfer.bAddOrderDate)
			{
				dateField = oSalesOrder.oMember.get_dtProp("OrderDate", new DateTime(0L));
				sOrderDate = msFormatDate(dateField, oTransfer.sAsciiDateFormat);
			}
			string sCustomerNumber;
			string sOPNumber = "";
			// The open-item number starts as the document number. A manual open-item number
			// replaces it and sets riCount to -1, which skips the reference lookup. For bStorno or
			// bCredit without a manual number, the referenced order's number is used when that
			// order's type has a nonzero Fincancials value and the number is non-empty. Example: a
			// credit note pointing at order 500, whose type qualifies, gets order 500's number.
			if (oTransfer.bAddOPNumber)
			{
				int riCount = 0;
				sOPNumber = oSalesOrder.oMember.get_sProp("OrderNumber", "");
				if (oSalesOrder.oMember.get_sProp("ManualOpenItemNumber", "").bIsNotNullOrEmpty())
				{
					sOPNumber = oSalesOrder.oMember.get_sProp("ManualOpenItemNumber", "");
					riCount = -1;
				}
				// | binds tighter than &&, so this reads (bStorno | bCredit) && riCount == 0.
				if (bStorno | bCredit && riCount == 0)
				{
					riCount = oSalesOrder.oMember.get_lProp("ReferenceOrderID", 0);
					if (riCount > 0)
					{
						int lReferencedOrderType = DataMethods.glGetDBValue(oClientInfo, "OrderType", "tdSalesOrders", "OrderID=" + riCount, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
						int lOrderTypeUseOpenItems = DataMethods.glGetDBValue(oClientInfo, "Fincancials", "tdSalesOrderTypes", "OrderType=" + lReferencedOrderType, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
						if (lOrderTypeUseOpenItems != 0)
						{
							string sOrderNumOfRefOrder = DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" + riCount, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
							if (sOrderNumOfRefOrder.bIsNotNullOrEmpty())
								sOPNumber = sOrderNumOfRefOrder;
						}
					}
				}
			}
			// Both branches take the document's customer number and replace it with the InvoiceTo
			// customer's number when InvoiceTo is set. That number becomes the customer account on
			// every line.
			switch (lOrderType)
			{
				case -3:
					sCustomerNumber = oSalesOrder.oMember.get_sProp("CustomerNumber", "");
					if (oSalesOrder.oMember.get_lProp("InvoiceTo", 0) != 0)
						sCustomerNumber = DataMethods.gsGetDBValue(oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" + oSalesOrder.oMember.get_lProp("InvoiceTo", 0), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					break;
				default:
					sCustomerNumber = oSalesOrder.oMember.get_sProp("CustomerNumber", "");
					if (oSalesOrder.oMember.get_lProp("InvoiceTo", 0) != 0)
						sCustomerNumber = DataMethods.gsGetDBValue(oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" + oSalesOrder.oMember.get_lProp("InvoiceTo", 0), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					break;
			}
			// With bUseForeignCurrency the document's own currency is written and amounts stay
			// unconverted. Otherwise the booking period's internal currency is written, and
			// amounts below are converted with the document's CurrRate.
			if (oTransfer.bUseForeignCurrency)
				sCurrUnit = oSalesOrder.oMember.get_sProp("CurrUnit", "");
			else
				sCurrUnit = Currencies.gsCurrUnitInternal(oClientInfo, oSalesOrder.oMember.get_lProp("BookingPeriod", 0));
			// Each tax line of the document yields its own groups, its own tax code and, if
			// needed, its own tax line. Positions with another tax key are ignored in that pass.
			foreach (SalesOrderTax oSalesTax in oSalesOrder.Taxes)
			{
				colGroup = mcolGetGroupedSalesOrderPos(oTransfer, oClientInfo, oSalesOrder, oSalesTax);
				if (colGroup is null)
				{
					return null;
				}
				// -1 means no transformation exists for the key, and the whole document is
				// rejected.
				lTaxKeyTaxCode = Tax.glGetTaxKeyTaxCode(oClientInfo, oTransfer.lAppType, oSalesTax.lTaxKey, oSalesOrder.oMember.get_dtProp("BookingDate", new DateTime(0L)));
				if (lTaxKeyTaxCode == -1)
				{
					oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Die Steuercodetransformation für Schlüssel '$1' ist nicht angelegt").Replace("$1", Convert.ToString(oSalesTax.lTaxKey)), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
					return null;
				}
				foreach (GroupedPos oGroupedPos in colGroup)
				{
					oPos = new BookingPos();
					oPos.sDate = sDate;
					oPos.sOrderDate = sOrderDate;
					oPos.sOrderNumber = sOrderNumber;
					oPos.sText = sText1;
					oPos.sAccount2 = oGroupedPos.sAccount;
					oPos.sAccount = sCustomerNumber;
					oPos.sCurrUnit = sCurrUnit;
					oPos.sCostCenter = oGroupedPos.sCostCenter;
					oPos.sCostObject = oGroupedPos.sCostObject;
					oPos.sTaxKey = Convert.ToString(lTaxKeyTaxCode);
					oPos.sOPNumber = sOPNumber;
					// With bTaxAutomatic the line carries gross (net plus tax) and no tax line is
					// written; otherwise it carries only the net sum. Example: net 100.00 and tax
					// 19.00 give a single 119.00 line, or a 100.00 line here plus a 19.00 tax
					// line.
					if (oTransfer.bTaxAutomatic)
						cValue = oGroupedPos.cNetSum + oGroupedPos.cTaxSum;
					else
						cValue = oGroupedPos.cNetSum;
					if (!oTransfer.bUseForeignCurrency)
						cValue = Currencies.gcCurrConvert(oClientInfo, cValue, oSalesOrder.oMember.get_dtProp("BookingDate", new DateTime(0L)), oSalesOrder.oMember.get_sProp("CurrUnit", ""), oSalesOrder.oMember.get_dProp("CurrRate", 0), "", 0, true);
					// Negation happens after conversion, so a cancellation writes, for example,
					// -119.00 and keeps the account order.
					if (bStorno)
						cValue *= -1;
					sTurnover = msCurrFormat(oTransfer, cValue);
					oPos.sTurnover = sTurnover;
					// Credit notes keep the positive amount and swap the two accounts instead.
					// sTurnover serves as the swap temporary only after its value has been stored
					// in the position.
					if (bCredit)
					{
						sTurnover = oPos.sAccount;
						oPos.sAccount = oPos.sAccount2;
						oPos.sAccount2 = sTurnover;
					}
					// The due date is the first payment's ValutaDate plus PaymentTarget days; a
					// 30-day target adds 30 days. Without payments the field stays unset.
					if (oSalesOrder.Payments.lCount() > 0)
					{
						dateField = oSalesOrder.Payments[0].oMember.get_dtProp("ValutaDate", new DateTime(0L));
						dtDueDate = DataTypeFunctions.DateAdd("d", oSalesOrder.Payments[0].oMember.get_lProp("PaymentTarget", 0), dateField);
						oPos.sDueDate = msFormatDate(dtDueDate, oTransfer.sAsciiDateFormat);
					}

					if (oTransfer.bAddPaymentCond)
					{
						if (oSalesOrder.Payments.lCount() > 0)
						{
							BusinessTasks.Sales.Orders.SalesOrderPayment oPayment = oSalesOrder.Payments[0];
							string PaymentConditionCode = oPayment.oMember.get_sProp("PaymentCondition", "");
							// PaymentCondition holds a condition ID. It is replaced by the
							// condition's short description, or by its long description when no
							// short one exists.
							PaymentConditionCode = DataMethods.gsGetDBValue(oClientInfo, "ISNULL(ConditionShortDesc,ConditionDesc)", "tdPaymentConditions", "ConditionID=" + DataTypeFunctions.glCInt(PaymentConditionCode), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
							oPos.sPaymentCondition = PaymentConditionCode;
							oPos.sCashDiscountDuration1 = oPayment.oMember.get_sProp("CashDiscountDuration1", "");
							oPos.sCashDiscountDuration2 = oPayment.oMember.get_sProp("CashDiscountDuration2", "");
							oPos.sPaymentTarget = oPayment.oMember.get_sProp("PaymentTarget", "");
							cValue = oPayment.oMember.get_cProp("CashDiscountPercent1", 0.0m);
							// Discount percentages go through msCurrFormat, so they get two
							// decimals and the configured decimal sign, like amounts.
							oPos.sCashDiscountPercent1 = msCurrFormat(oTransfer, cValue);
							cValue = oPayment.oMember.get_cProp("CashDiscountPercent2", 0.0m);
							oPos.sCashDiscountPercent2 = msCurrFormat(oTransfer, cValue);
						}
					}
					colPos.Add(oPos, "", -1, -1);
				}


				// Only without bTaxAutomatic: one extra line per tax line books the document's tax
				// value for this key against the key's tax account for the document's division.
				// This line has no cost center or cost object. A missing account ID or account
				// number rejects the document.
				if (!oTransfer.bTaxAutomatic)
				{
					oPos = new BookingPos();
					oPos.sDate = sDate;
					oPos.sOrderDate = sOrderDate;
					oPos.sOrderNumber = sOrderNumber;
					oPos.sText = sText1;
					oPos.sAccount = sCustomerNumber;
					oPos.sCurrUnit = sCurrUnit;
					oPos.sTaxKey = Convert.ToString(lTaxKeyTaxCode);
					oPos.sOPNumber = sOPNumber;
					lCounterAccountID = TaxKeysTaxCodes.glGetTaxAccount(oClientInfo, true, oSalesTax.lTaxKey, oSalesOrder.oMember.get_lProp("DivisionNr", 0));
					if (lCounterAccountID == 0)
					{
						oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Steuerkonto für Steuerschlüssel $1 fehlt").Replace("$1", Convert.ToString(oSalesTax.lTaxKey)), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
						return null;
					}
					sCounterAccount = DataMethods.gsGetDBValue(oClientInfo, "AccountNumber", "tdImpersonalAccounts", "AccountID=" + lCounterAccountID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					if (sCounterAccount.bIsNullOrEmpty())
					{
						oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Steuerkonto für Steuerschlüssel $1 fehlerhaft").Replace("$1", Convert.ToString(oSalesTax.lTaxKey)), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
						return null;
					}
					oPos.sAccount2 = sCounterAccount;
					// The tax line takes the document's own cTaxValue for this key, not a sum of
					// the group tax sums.
					cValue = oSalesTax.cTaxValue;
					if (!oTransfer.bUseForeignCurrency)
						cValue = Currencies.gcCurrConvert(oClientInfo, cValue, oSalesOrder.oMember.get_dtProp("BookingDate", new DateTime(0L)), oSalesOrder.oMember.get_sProp("CurrUnit", ""), oSalesOrder.oMember.get_dProp("CurrRate", 0), "", 0, true);
					if (bStorno)
						cValue *= -1;
					sTurnover = msCurrFormat(oTransfer, cValue);

					oPos.sTurnover = sTurnover;
					if (bCredit)
					{
						sTurnover = oPos.sAccount;
						oPos.sAccount = oPos.sAccount2;
						oPos.sAccount2 = sTurnover;
					}
					if (oSalesOrder.Payments.lCount() > 0)
					{
						dateField = oSalesOrder.Payments[0].oMember.get_dtProp("ValutaDate", new DateTime(0L));
						dtDueDate = DataTypeFunctions.DateAdd("d", oSalesOrder.Payments[0].oMember.get_lProp("PaymentTarget", 0), dateField);
						oPos.sDueDate = msFormatDate(dtDueDate, oTransfer.sAsciiDateFormat);
					}
					if (oTransfer.bAddPaymentCond)
					{
						if (oSalesOrder.Payments.lCount() > 0)
						{
							BusinessTasks.Sales.Orders.SalesOrderPayment oPayment = oSalesOrder.Payments[0];
							string PaymentConditionCode = oPayment.oMember.get_sProp("PaymentCondition", "");
							PaymentConditionCode = DataMethods.gsGetDBValue(oClientInfo, "ISNULL(ConditionShortDesc,ConditionDesc)", "tdPaymentConditions", "ConditionID=" + DataTypeFunctions.glCInt(PaymentConditionCode), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
							oPos.sPaymentCondition = PaymentConditionCode;
							oPos.sCashDiscountDuration1 = oPayment.oMember.get_sProp("CashDiscountDuration1", "");
							oPos.sCashDiscountDuration2 = oPayment.oMember.get_sProp("CashDiscountDuration2", "");
							oPos.sPaymentTarget = oPayment.oMember.get_sProp("PaymentTarget", "");
							cValue = oPayment.oMember.get_cProp("CashDiscountPercent1", 0.0m);
							oPos.sCashDiscountPercent1 = msCurrFormat(oTransfer, cValue);
							cValue = oPayment.oMember.get_cProp("CashDiscountPercent2", 0.0m);
							oPos.sCashDiscountPercent2 = msCurrFormat(oTransfer, cValue);
						}
					}
					colPos.Add(oPos, "", -1, -1);
				}
			}
			return colPos;
		}
		/// <summary>
		/// Purchase counterpart of mcolGetSalesOrderBookingPos. Here the expense account is first
		/// and the supplier number second, and the text is cut to 30 characters. The tax code comes
		/// from glGetTaxKeyTaxCode2, and the tax-account lookup passes false. bStorno and bCredit
		/// are handled as on the sales side.
		/// </summary>
		private Collection mcolGetPurchaseOrderBookingPos(ClientInfo oClientInfo, clsTransfer oTransfer, int lOrderID)
		{
			PurchaseOrder oPurchaseOrder;
			BookingPos oPos;
			Collection colPos, colGroup;
			string sTurnover, sCurrUnit;
			decimal cValue;
			int lTaxKeyTaxCode, lCounterAccountID;
			string sCounterAccount;
			bool bStorno = false, bCredit = false;
			oPurchaseOrder = new PurchaseOrder();
			if (oPurchaseOrder.gbLoad(oClientInfo, lOrderID, false) == false)
			{
				oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen des Belegs $1").Replace("$1", Convert.ToString(lOrderID)), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
				return null;
			}
			int lOrderType = DataMethods.glGetDBValue(oClientInfo, "Fincancials", "tdPurchaseOrderTypes", "OrderType=" + oPurchaseOrder.oMember.get_lProp("OrderType", 0), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
			string sText1;
			switch (lOrderType)
			{
				case 1:
					sText1 = Dictionary.gsTranslate(oClientInfo, "Gutschrift");
					bCredit = true;
					break;
				case 2:
					sText1 = Dictionary.gsTranslate(oClientInfo, "Stornorechnung");
					bStorno = true;
					break;
				default:
					sText1 = Dictionary.gsTranslate(oClientInfo, "Eingangsrechnung");
					break;
			}
			string sText1Copy = sText1;
			if (oTransfer.sBookingTextPurchase.bIsNotNullOrEmpty())
			{
				sText1 = oTransfer.sBookingTextPurchase;
				// Only $10 is replaced before $1 here, for the same reason as on the sales side:
				// replacing $1 first would split $10.
				if (sText1.Contains("$10"))
				{
					sText1 = StringFunctions.Replace(sText1, "$10", oPurchaseOrder.oMember.get_lProp("ProjectID", 0) > 0 ? DataMethods.gsGetDBValue(oClientInfo, "ProjectNumber", "tdProjects", "ProjectID=" + oPurchaseOrder.oMember.get_lProp("ProjectID", 0), "", PublicEnums.wfEnumDataSources.wfDataSourceData) : string.Empty, true);
				}
				sText1 = StringFunctions.Replace(sText1, "$1", sText1Copy, true);
				sText1 = StringFunctions.Replace(sText1, "$2", oPurchaseOrder.oMember.get_sProp("OrderNumber", ""), true);
				sText1 = StringFunctions.Replace(sText1, "$3", oPurchaseOrder.oMember.get_sProp("SupplierNumber", ""), true);
				sText1 = StringFunctions.Replace(sText1, "$4", oPurchaseOrder.oMember.get_sProp("Matchcode", ""), true);
				sText1 = StringFunctions.Replace(sText1, "$5", oPurchaseOrder.oMember.get_sProp("ReferenceText", ""), true);
				sText1 = StringFunctions.Replace(sText1, "$6", oPurchaseOrder.oMember.get_sProp("ReferenceOrderNumber", ""), true);
				sText1 = StringFunctions.Replace(sText1, "$7", oPurchaseOrder.oMember.get_sProp("MainReferenceNumber", ""), true);
				sText1 = StringFunctions.Replace(sText1, "$8", oPurchaseOrder.oMember.get_sProp("Name1", ""), true);
				sText1 = StringFunctions.Replace(sText1, "$9", oPurchaseOrder.oMember.get_sProp("Name2", ""), true);
			}
			sText1 = StringFunctions.Left(sText1, 30);
			sText1 = StringFunctions.Replace(sText1, ";", ",", true);
			colPos = new Collection();
			string sOrderNumber = oPurchaseOrder.oMember.get_sProp("OrderNumber", "");
			// A non-empty ReferenceOrderNumber replaces the document number in the number column
			// of every line.
			if (oPurchaseOrder.oMember.get_sProp("ReferenceOrderNumber", "").bIsNotNullOrEmpty())
				sOrderNumber = oPurchaseOrder.oMember.get_sProp("ReferenceOrderNumber", "");
			DateTime dateField = oPurchaseOrder.oMember.get_dtProp("BookingDate", new DateTime(0L));
			string sDate = msFormatDate(dateField, oTransfer.sAsciiDateFormat);
			string sOrderDate = "";
			if (oTransfer.bAddOrderDate)
			{
				dateField = oPurchaseOrder.oMember.get_dtProp("OrderDate", new DateTime(0L));
				sOrderDate = msFormatDate(dateField, oTransfer.sAsciiDateFormat);
			}
			string sSupplierNumber;
			string sOPNumber = "";
			// A non-empty ReferenceOrderNumber is used as the open-item number, and riCount -1
			// then skips the lookup. Otherwise, for bStorno or bCredit, the referenced order's
			// number is used, falling back to the document's own number when that lookup returns
			// empty. Unlike the sales side, the referenced order's type is not consulted.
			if (oTransfer.bAddOPNumber)
			{
				int riCount = 0;
				sOPNumber = oPurchaseOrder.oMember.get_sProp("OrderNumber", "");
				if (oPurchaseOrder.oMember.get_sProp("ReferenceOrderNumber", "").bIsNotNullOrEmpty())
				{
					sOPNumber = oPurchaseOrder.oMember.get_sProp("ReferenceOrderNumber", "");
					riCount = -1;
				}
				if (bStorno | bCredit && riCount == 0)
				{
					riCount = oPurchaseOrder.oMember.get_lProp("ReferenceOrderID", 0);
					if (riCount > 0)
					{
						sOPNumber = DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdPurchaseOrders", "OrderID=" + riCount, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
						if (sOPNumber.bIsNullOrEmpty())
						{
							sOPNumber = oPurchaseOrder.oMember.get_sProp("OrderNumber", "");
							riCount = 0;
						}
					}
				}
			}

			// The InvoiceFrom supplier replaces the document's supplier when set.
			sSupplierNumber = oPurchaseOrder.oMember.get_sProp("SupplierNumber", "");
			if (oPurchaseOrder.oMember.get_lProp("InvoiceFrom", 0) != 0)
				sSupplierNumber = DataMethods.gsGetDBValue(oClientInfo, "SupplierNumber", "tdSuppliers", "SupplierID=" + oPurchaseOrder.oMember.get_lProp("InvoiceFrom", 0), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (oTransfer.bUseForeignCurrency)
				sCurrUnit = oPurchaseOrder.oMember.get_sProp("CurrUnit", "");
			else
				sCurrUnit = Currencies.gsCurrUnitInternal(oClientInfo, oPurchaseOrder.oMember.get_lProp("BookingPeriod", 0));
			foreach (PurchaseOrderTax oPurchaseTax in oPurchaseOrder.Taxes)
			{
				colGroup = mcolGetGroupedPurchaseOrderPos(oTransfer, oClientInfo, oPurchaseOrder, oPurchaseTax);
				if (colGroup is null)
					return null;
				lTaxKeyTaxCode = Tax.glGetTaxKeyTaxCode2(oClientInfo, oTransfer.lAppType, oPurchaseTax.lTaxKey, oPurchaseOrder.oMember.get_dtProp("BookingDate", new DateTime(0L)));
				if (lTaxKeyTaxCode == -1)
				{
					oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Die Steuercodetransformation für Schlüssel '$1' ist nicht angelegt").Replace("$1", Convert.ToString(oPurchaseTax.lTaxKey)), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
					return null;
				}
				foreach (GroupedPos oGroupedPos in colGroup)
				{
					oPos = new BookingPos();
					oPos.sDate = sDate;
					oPos.sOrderDate = sOrderDate;
					oPos.sOrderNumber = sOrderNumber;
					oPos.sText = sText1;
					oPos.sAccount = oGroupedPos.sAccount;
					oPos.sAccount2 = sSupplierNumber;
					oPos.sCurrUnit = sCurrUnit;
					oPos.sCostCenter = oGroupedPos.sCostCenter;
					oPos.sCostObject = oGroupedPos.sCostObject;
					oPos.sTaxKey = Convert.ToString(lTaxKeyTaxCode);
					oPos.sOPNumber = sOPNumber;
					if (oTransfer.bTaxAutomatic)
						cValue = oGroupedPos.cNetSum + oGroupedPos.cTaxSum;
					else
						cValue = oGroupedPos.cNetSum;
					if (!oTransfer.bUseForeignCurrency)
						cValue = Currencies.gcCurrConvert(oClientInfo, cValue, oPurchaseOrder.oMember.get_dtProp("BookingDate", new DateTime(0L)), oPurchaseOrder.oMember.get_sProp("CurrUnit", ""), oPurchaseOrder.oMember.get_dProp("CurrRate", 0), "", 0, true);
					if (bStorno)
						cValue *= -1;
					sTurnover = msCurrFormat(oTransfer, cValue);
					oPos.sTurnover = sTurnover;
					if (bCredit)
					{
						sTurnover = oPos.sAccount;
						oPos.sAccount = oPos.sAccount2;
						oPos.sAccount2 = sTurnover;
					}
					// The due date is computed as on the sales side. Purchase lines carry no
					// payment-condition data.
					if (oPurchaseOrder.Payments.lCount() > 0)
					{
						dateField = ((PurchaseOrderPayment)oPurchaseOrder.Payments[0]).oMember.get_dtProp("ValutaDate", new DateTime(0L));
						oPos.sDueDate = msFormatDate(DataTypeFunctions.DateAdd("d", ((PurchaseOrderPayment)oPurchaseOrder.Payments[0]).oMember.get_lProp("PaymentTarget", 0), dateField), oTransfer.sAsciiDateFormat);
					}
					colPos.Add(oPos, "", -1, -1);
				}

				if (!oTransfer.bTaxAutomatic)
				{
					oPos = new BookingPos();
					oPos.sDate = sDate;
					oPos.sOrderDate = sOrderDate;
					oPos.sOrderNumber = sOrderNumber;
					oPos.sText = sText1;
					oPos.sAccount2 = sSupplierNumber;
					oPos.sCurrUnit = sCurrUnit;
					oPos.sTaxKey = Convert.ToString(lTaxKeyTaxCode);
					oPos.sOPNumber = sOPNumber;
					// The tax account is read for the purchase side (false), followed by its
					// account number; a miss in either rejects the document. On this line the tax
					// account comes first and the supplier second, mirroring the expense lines.
					lCounterAccountID = TaxKeysTaxCodes.glGetTaxAccount(oClientInfo, false, oPurchaseTax.lTaxKey, oPurchaseOrder.oMember.get_lProp("DivisionNr", 0));
					if (lCounterAccountID == 0)
					{
						oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Steuerkonto für Steuerschlüssel $1 fehlt").Replace("$1", Convert.ToString(oPurchaseTax.lTaxKey)), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
						return null;
					}
					sCounterAccount = DataMethods.gsGetDBValue(oClientInfo, "AccountNumber", "tdImpersonalAccounts", "AccountID=" + lCounterAccountID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					if (sCounterAccount.bIsNullOrEmpty())
					{
						oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Steuerkonto für Steuerschlüssel $1 fehlerhaft").Replace("$1", Convert.ToString(oPurchaseTax.lTaxKey)), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
						return null;
					}
					oPos.sAccount = sCounterAccount;
					cValue = oPurchaseTax.cTaxValue;
					if (!oTransfer.bUseForeignCurrency)
						cValue = Currencies.gcCurrConvert(oClientInfo, cValue, oPurchaseOrder.oMember.get_dtProp("BookingDate", new DateTime(0L)), oPurchaseOrder.oMember.get_sProp("CurrUnit", ""), oPurchaseOrder.oMember.get_dProp("CurrRate", 0), "", 0, true);
					if (bStorno)
						cValue *= -1;
					sTurnover = msCurrFormat(oTransfer, cValue);
					oPos.sTurnover = sTurnover;
					if (bCredit)
					{
						sTurnover = oPos.sAccount;
						oPos.sAccount = oPos.sAccount2;
						oPos.sAccount2 = sTurnover;
					}
					colPos.Add(oPos, "", -1, -1);
				}
			}
			return colPos;
		}

		/// <summary>
		/// Appends one field. Semicolons inside the value become commas so they cannot split the
		/// field, and a semicolon ends it: "A;B" appends "A,B;". Every field, the last one
		/// included, ends with a semicolon. The return value is always true.
		/// </summary>
		private bool mbAppendItem(ClientInfo oClientInfo, FastString oString, string sValue)
		{
			oString.bAppend(StringFunctions.Replace(sValue, ";", ",", true));
			oString.bAppend(";");
			return true;
		}

		/// <summary>
		/// Creates a fresh output folder under the client's document path and current database,
		/// named from the client ID plus a random number, and returns it with a trailing backslash.
		/// An existing folder of that name is deleted first, and the database-level folder is
		/// created if missing. If a folder cannot be created, an error is logged and an empty
		/// string returned, which gbStartTransfer treats as failure.
		/// </summary>
		private string msGetFilePath(ClientInfo oClientInfo, clsTransfer oTransfer, DynamicObject oProperties)
		{
			string sPath, sDocPath;
			string sTemp;
			Folder oFolder = null;
			sDocPath = oClientInfo.sClientID + Convert.ToString(BasicFunctions.Rnd() * 100000d);
			sTemp = oClientInfo.sDocPath + "\\" + oClientInfo.oClientProperties.get_sCurrentDatabase(true);
			sPath = sTemp + "\\" + sDocPath;
			// Exceptions from GetFolder are swallowed. oFolder then stays null, which the checks
			// below read as "not there".
			try
			{
				oFolder = FileSystem.GetFolder(sPath);
			}
			catch
			{
			}
			if (oFolder is object)
			{
				try
				{
					// A failed delete is ignored; the later CreateFolder call and its null check
					// decide whether the path is usable.
					oFolder.Delete();
				}
				catch
				{
				}
			}
			oFolder = null;
			try
			{
				oFolder = FileSystem.GetFolder(sTemp);
			}
			catch
			{
			}
			if (oFolder is null)
			{
				try
				{
					oFolder = FileSystem.CreateFolder(sTemp);
				}
				catch
				{
				}
				if (oFolder is null)
				{
					oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Erstellen des Ausgabe-Pfads."), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
					return "";
				}
			}
			oFolder = null;
			try
			{
				oFolder = FileSystem.CreateFolder(sPath);
			}
			catch
			{
			}
			if (oFolder is null)
			{
				oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Erstellen des Ausgabe-Pfads."), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
				return "";
			}
			return sPath + "\\";
		}

		/// <summary>
		/// Archives the run's files. The folder path, batch ID and transfer type come from client
		/// values. The method inserts one file-group row, then one tdTransferAccountingFiles row
		/// per file with its text stored as memo content, and finally deletes the folder. Without a
		/// stored path or an openable folder it returns false and writes nothing.
		/// </summary>
		private bool mbStoreFiles(ClientInfo oClientInfo)
		{
			Folder oFolder;
			string sFileName;
			string sPath = ClientValues.gsGetClientValue(oClientInfo, "TransferAccountingAscii_FilePath", "");
			if (sPath.bIsNullOrEmpty())
				return false;
			oFolder = FileSystem.GetFolder(sPath);
			if (oFolder is null)
				return false;

			int lBatchID, lFileGroupID, lFileID;
			FileReader oFile;
			string sContent;
			string sSQL;
			string sShortDesc, sDesc, sTemp;


			lBatchID = ClientValues.glGetClientValue(oClientInfo, "TransferAccountingAscii_BatchID", 0);
			int lTransferType = ClientValues.glGetClientValue(oClientInfo, "TransferAccountingAscii_TransferType", 0);
			// Types 3 to 6 get a short description starting with S and the first description text;
			// all other types get B and the second text. The letter is followed by today's date in
			// the pattern "ddmmyy".
			if (lTransferType > 2 && lTransferType < 7)
			{
				sShortDesc = "S" + StringFunctions.Format(System.DateTime.Today, "ddmmyy");
				sDesc = Dictionary.gsTranslate(oClientInfo, "Stammdatenübergabe ASCII");
			}
			else
			{
				sShortDesc = "B" + StringFunctions.Format(System.DateTime.Today, "ddmmyy");
				sDesc = Dictionary.gsTranslate(oClientInfo, "Bewegungsdatenübergabe ASCII");
			}

			// Keeps short descriptions unique per letter and day by looking up the largest
			// existing one with the same start. If that is seven characters long (letter plus six
			// date characters), the new one gets suffix A. If it is eight long, its last character
			// is raised by one, so A becomes B. With no match the base stays without a suffix.
			sTemp = DataMethods.gsGetDBValue(oClientInfo, "MAX(FileGroupShortDesc)", "tdTransferAccountingFileGroups", "FileGroupShortDesc Like " + (sShortDesc + "%").gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (StringFunctions.Len(sTemp) == 7)
				sShortDesc = sShortDesc + "A";
			else if (StringFunctions.Len(sTemp) == 8)
				sShortDesc = sShortDesc + StringFunctions.Chr(StringFunctions.Asc(StringFunctions.Right(sTemp, 1)) + 1).ToString();
			// The long description gets the short one and the user description appended.
			sDesc = sDesc + " " + sShortDesc;
			sDesc = sDesc + " " + User.gsGetUserDesc(oClientInfo);


			// The group ID is fetched before the insert and reused as the foreign key of every
			// file row below.
			lFileGroupID = RecordID.glGetNextRecordID(oClientInfo, "tdTransferAccountingFileGroups");
			sSQL = "INSERT INTO tdTransferAccountingFileGroups(FileGroupID,DivisionNr,CreationDate, CreationUser,FileGroupShortDesc,FileGroupDesc,ApplicationID,BatchID) " + " VALUES (" + lFileGroupID + "," + oClientInfo.oClientProperties.lDivisionNr + "," + DataTools.gsDate2Sql(System.DateTime.Today) + "," + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) + "," + DataTools.gsStr2Sql(sShortDesc) + "," + DataTools.gsStr2Sql(sDesc) + ",6," + lBatchID + ")";
			DataMethods2.glDBExecute(oClientInfo, sSQL);

			// Each file is read into memory whole. Its row is inserted with Binary 0 first, then
			// the content is written with gbUpdateMemo, keyed by the new FileID.
			foreach (File oTmpFile in oFolder.Files)
			{
				sFileName = oTmpFile.Name;

				oFile = FileSystem.OpenTextFile(oTmpFile.Path);
				sContent = oFile.ReadAll();
				oFile.Close();

				lFileID = RecordID.glGetNextRecordID(oClientInfo, "tdTransferAccountingFiles");
				sSQL = "INSERT INTO tdTransferAccountingFiles(FileID,FileGroupID,FileName,Binary)" + " VALUES(" + lFileID + "," + lFileGroupID + "," + DataTools.gsStr2Sql(sFileName) + ",0)";
				DataMethods2.glDBExecute(oClientInfo, sSQL);
				DataMethods2.gbUpdateMemo(oClientInfo, "tdTransferAccountingFiles", "FileContent", sContent, "FileID=" + lFileID);
			}

			// Komplette Ausgabepfad rekursiv löschen
			oFolder.Delete();
			return true;
		}

		/// <summary>
		/// Groups the sales positions of one tax key by target account, and with bSplitCostCenters
		/// also by cost center and cost object, summing net turnover and per-position rounded tax.
		/// A position's account is its own sales account, else the account template filled with
		/// revenue codes, else the key's default account. The tracked group then absorbs rounding
		/// differences against the document's tax line. Returns null, with an error logged, when
		/// the key has no default account or the template yields no account.
		/// </summary>
		private Collection mcolGetGroupedSalesOrderPos(clsTransfer oTransfer, ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderTax oSalesTax)
		{
			Collection colGroup;
			int lPosType;
			GroupedPos oGroupedPos = null;
			int lTaxKey;
			string sCostCenter, sCostObject;
			string sCounterAccountTemplate;
			int lCounterAccountID;
			string sCounterAccount;
			string sSingleCostCenter, sSingleCostObject;
			string sSingleAccount;
			decimal cSingleTurnover, cSingleTurnoverTax;
			decimal cTotalPosTurnover = default;
			decimal cTotalPosTaxValue = default;
			bool bSearchRevenueCode;
			lTaxKey = oSalesTax.lTaxKey;
			// The document's cost center and cost object numbers are the defaults for positions
			// that name none.
			sCostCenter = DataMethods.gsGetDBValue(oClientInfo, "CostCenterNumber", "tdCostCenter", "CostCenterID=" + oSalesOrder.oMember.get_lProp("CostCenter", 0), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			sCostObject = DataMethods.gsGetDBValue(oClientInfo, "CostObjectiveNumber", "tdCostObjectives", "CostObjectiveID=" + oSalesOrder.oMember.get_lProp("CostObjective", 0), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			sCounterAccountTemplate = TaxKeysTaxCodes.gsGetAccountTemplate(oClientInfo, true, lTaxKey, oSalesOrder.oMember.get_lProp("DivisionNr", 0));
			lCounterAccountID = TaxKeysTaxCodes.glGetDefaultAccount(oClientInfo, true, lTaxKey, oSalesOrder.oMember.get_lProp("DivisionNr", 0));
			if (lCounterAccountID == 0)
			{
				oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Kontenzuordnung für Steuerschlüssel $1 fehlt").Replace("$1", Convert.ToString(lTaxKey)), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
				return null;
			}
			sCounterAccount = DataMethods.gsGetDBValue(oClientInfo, "AccountNumber", "tdImpersonalAccounts", "AccountID=" + lCounterAccountID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			colGroup = new Collection();
			foreach (SalesOrderPos oPos in oSalesOrder.Positions)
			{
				lPosType = oPos.oMember.get_lProp("PosType", 0);
				// Only positions with PosType 1 or 2 and this tax line's key are booked; all
				// others are skipped.
				if ((lPosType == 1 || lPosType == 2) && lTaxKey == oPos.oMember.get_lProp("TaxKey", 0))
				{
					if (oPos.oMember.get_lProp("CostCenter", 0) == 0)
						sSingleCostCenter = sCostCenter;
					else
						sSingleCostCenter = DataMethods.gsGetDBValue(oClientInfo, "CostCenterNumber", "tdCostCenter", "CostCenterID=" + oPos.oMember.get_lProp("CostCenter", 0), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					if (oPos.oMember.get_lProp("CostObjective", 0) == 0)
						sSingleCostObject = sCostObject;
					else
						sSingleCostObject = DataMethods.gsGetDBValue(oClientInfo, "CostObjectiveNumber", "tdCostObjectives", "CostObjectiveID=" + oPos.oMember.get_lProp("CostObjective", 0), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					// A SalesAccountID on the position wins. Otherwise the template is used when
					// the document or the position has a revenue code, or when
					// bUseDefaultAccountOnEmptyRevenueCodes is off. With that setting on and no
					// code anywhere, the default account applies.
					bSearchRevenueCode = oSalesOrder.oMember.get_sProp("RevenueCode", "").bIsNotNullOrEmpty() || oPos.oMember.get_sProp("RevenueCode", "").bIsNotNullOrEmpty();
					if (oPos.oMember.get_lProp("SalesAccountID", 0) != 0)
						sSingleAccount = DataMethods.gsGetDBValue(oClientInfo, "AccountNumber", "tdImpersonalAccounts", "AccountID=" + oPos.oMember.get_lProp("SalesAccountID", 0), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					else if (sCounterAccountTemplate.bIsNotNullOrEmpty() && ((bSearchRevenueCode || !oTransfer.bUseDefaultAccountOnEmptyRevenueCodes)))
					{
						sSingleAccount = msFillRevenueTemplate(oClientInfo, sCounterAccountTemplate, oSalesOrder.oMember.get_sProp("RevenueCode", ""), oPos.oMember.get_sProp("RevenueCode", ""));
						if (sSingleAccount.bIsNullOrEmpty())
							return null;
					}
					else
						sSingleAccount = sCounterAccount;
					bool bFound = false;
					GroupedPos oCurrentGroup = null;
					foreach (GroupedPos oGroup in colGroup)
					{
						// Without bSplitCostCenters groups match by account only and leave the
						// cost fields empty, so positions with different cost centers merge into
						// one line.
						if (oTransfer.bSplitCostCenters)
						{
							if (oGroup.sAccount == sSingleAccount && oGroup.sCostCenter == sSingleCostCenter && oGroup.sCostObject == sSingleCostObject)
							{
								oCurrentGroup = oGroup;
								bFound = true;
								break;
							}
						}
						else
						{
							if (oGroup.sAccount == sSingleAccount)
							{
								oCurrentGroup = oGroup;
								bFound = true;
								break;
							}
						}
					}
					if (!bFound)
					{
						oCurrentGroup = new GroupedPos();
						oCurrentGroup.sAccount = sSingleAccount;
						if (oTransfer.bSplitCostCenters)
						{
							oCurrentGroup.sCostCenter = sSingleCostCenter;
							oCurrentGroup.sCostObject = sSingleCostObject;
						}
						colGroup.Add(oCurrentGroup, "", -1, -1);
					}
					cSingleTurnover = oPos.oMember.get_cProp("Turnover", 0.0m);
					// Each position's tax is rounded to two decimals before summing, so the totals
					// can drift from the document's tax value and need the correction below.
					cSingleTurnoverTax = Math.Round(Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cSingleTurnover, true), 2);
					cTotalPosTurnover = cTotalPosTurnover + cSingleTurnover;
					cTotalPosTaxValue = cTotalPosTaxValue + cSingleTurnoverTax;
					oCurrentGroup.cNetSum = oCurrentGroup.cNetSum + cSingleTurnover;
					oCurrentGroup.cTaxSum = oCurrentGroup.cTaxSum + cSingleTurnoverTax;
					// oGroupedPos follows the group whose running tax sum is highest after each
					// addition; that group receives the rounding corrections.
					if (oGroupedPos is null)
					{
						oGroupedPos = oCurrentGroup;
					}
					else
					{
						if (oCurrentGroup.cTaxSum > oGroupedPos.cTaxSum)
						{
							oGroupedPos = oCurrentGroup;
						}
					}
				}
			}
			// With no matching positions an empty collection is returned, so the caller writes no
			// position lines, and the corrections below, which need oGroupedPos, are skipped.
			if (colGroup.Count() == 0)
			{
				return colGroup;
			}
			decimal cTemp;

			// Adjust the tax values for rounding errors
			if (cTotalPosTaxValue != oSalesTax.cTaxValue)
			{
				// Example: rounded position taxes sum to 5.69 while the tax line holds 5.70. cTemp
				// is then -0.01 and the tracked group's tax sum rises by 0.01, so the group taxes
				// add up to the document value.
				cTemp = cTotalPosTaxValue - oSalesTax.cTaxValue;
				oGroupedPos.cTaxSum = oGroupedPos.cTaxSum - cTemp;
			}

			// Adjust the turnover values for rounding errors
			if (oSalesOrder.oMember.get_lProp("PriceType", 0) != 0)
			{
				// With a nonzero PriceType, cTaxBase is treated as including tax, so the expected
				// net is cTaxBase minus cTaxValue; otherwise it is cTaxBase itself. Example:
				// cTaxBase 119.00, cTaxValue 19.00 and positions summing to 99.99 give cTemp
				// -0.01, and the tracked group's net rises by 0.01.
				if (cTotalPosTurnover != oSalesTax.cTaxBase - oSalesTax.cTaxValue)
				{
					cTemp = cTotalPosTurnover - (oSalesTax.cTaxBase - oSalesTax.cTaxValue);
					oGroupedPos.cNetSum = oGroupedPos.cNetSum - cTemp;
				}
			}
			else
			{
				if (cTotalPosTurnover != oSalesTax.cTaxBase)
				{
					cTemp = cTotalPosTurnover - oSalesTax.cTaxBase;
					oGroupedPos.cNetSum = oGroupedPos.cNetSum - cTemp;
				}
			}
			return colGroup;
		}

		/// <summary>
		/// Purchase counterpart of mcolGetGroupedSalesOrderPos, with the same grouping and rounding
		/// correction. It uses PurchaseAccountID and ExpenseCode instead of SalesAccountID and
		/// RevenueCode, and the purchase-side (false) account template and default account.
		/// </summary>
		private Collection mcolGetGroupedPurchaseOrderPos(clsTransfer oTransfer, ClientInfo oClientInfo, PurchaseOrder oPurchaseOrder, PurchaseOrderTax oPurchaseTax)
		{
			Collection colGroup;
			int lPosType;
			GroupedPos oGroupedPosMax = null;
			int lTaxKey;
			string sCostCenter, sCostObject;
			string sCounterAccountTemplate;
			int lCounterAccountID;
			string sCounterAccount;
			string sSingleCostCenter, sSingleCostObject;
			string sSingleAccount;
			decimal cSingleTurnover, cSingleTurnoverTax;
			decimal cTotalPosTurnover = default;
			decimal cTotalPosTaxValue = default;
			bool bSearchRevenueCode;
			lTaxKey = oPurchaseTax.lTaxKey;
			sCostCenter = DataMethods.gsGetDBValue(oClientInfo, "CostCenterNumber", "tdCostCenter", "CostCenterID=" + oPurchaseOrder.oMember.get_lProp("CostCenter", 0), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			sCostObject = DataMethods.gsGetDBValue(oClientInfo, "CostObjectiveNumber", "tdCostObjectives", "CostObjectiveID=" + oPurchaseOrder.oMember.get_lProp("CostObjective", 0), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			sCounterAccountTemplate = TaxKeysTaxCodes.gsGetAccountTemplate(oClientInfo, false, lTaxKey, oPurchaseOrder.oMember.get_lProp("DivisionNr", 0));
			lCounterAccountID = TaxKeysTaxCodes.glGetDefaultAccount(oClientInfo, false, lTaxKey, oPurchaseOrder.oMember.get_lProp("DivisionNr", 0));
			if (lCounterAccountID == 0)
			{
				oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Kontenzuordnung für Steuerschlüssel $1 fehlt").Replace("$1", Convert.ToString(lTaxKey)), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
				return null;
			}
			sCounterAccount = DataMethods.gsGetDBValue(oClientInfo, "AccountNumber", "tdImpersonalAccounts", "AccountID=" + lCounterAccountID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			colGroup = new Collection();
			foreach (PurchaseOrderPos oPos in oPurchaseOrder.Positions)
			{
				lPosType = oPos.oMember.get_lProp("PosType", 0);
				if ((lPosType == 1 || lPosType == 2) && lTaxKey == oPos.oMember.get_lProp("TaxKey", 0))
				{
					if (oPos.oMember.get_lProp("CostCenter", 0) == 0)
						sSingleCostCenter = sCostCenter;
					else
						sSingleCostCenter = DataMethods.gsGetDBValue(oClientInfo, "CostCenterNumber", "tdCostCenter", "CostCenterID=" + oPos.oMember.get_lProp("CostCenter", 0), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					if (oPos.oMember.get_lProp("CostObjective", 0) == 0)
						sSingleCostObject = sCostObject;
					else
						sSingleCostObject = DataMethods.gsGetDBValue(oClientInfo, "CostObjectiveNumber", "tdCostObjectives", "CostObjectiveID=" + oPos.oMember.get_lProp("CostObjective", 0), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					// Expense codes play the revenue codes' role in the template: x takes the
					// position's code, y the document's.
					bSearchRevenueCode = oPurchaseOrder.oMember.get_sProp("ExpenseCode", "").bIsNotNullOrEmpty() || oPos.oMember.get_sProp("ExpenseCode", "").bIsNotNullOrEmpty();
					if (oPos.oMember.get_lProp("PurchaseAccountID", 0) != 0)
						sSingleAccount = DataMethods.gsGetDBValue(oClientInfo, "AccountNumber", "tdImpersonalAccounts", "AccountID=" + oPos.oMember.get_lProp("PurchaseAccountID", 0), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					else if (sCounterAccountTemplate.bIsNotNullOrEmpty() && ((bSearchRevenueCode || !oTransfer.bUseDefaultAccountOnEmptyRevenueCodes)))
					{
						sSingleAccount = msFillRevenueTemplate(oClientInfo, sCounterAccountTemplate, oPurchaseOrder.oMember.get_sProp("ExpenseCode", ""), oPos.oMember.get_sProp("ExpenseCode", ""));
						if (sSingleAccount.bIsNullOrEmpty())
							return null;
					}
					else
						sSingleAccount = sCounterAccount;
					bool bFound = false;
					GroupedPos oCurrentGroup = null;
					foreach (GroupedPos oGroup in colGroup)
					{
						if (oTransfer.bSplitCostCenters)
						{
							if (oGroup.sAccount == sSingleAccount && oGroup.sCostCenter == sSingleCostCenter && oGroup.sCostObject == sSingleCostObject)
							{
								oCurrentGroup = oGroup;
								bFound = true;
								break;
							}
						}
						else
						{
							if (oGroup.sAccount == sSingleAccount)
							{
								oCurrentGroup = oGroup;
								bFound = true;
								break;
							}
						}
					}
					if (!bFound)
					{
						oCurrentGroup = new GroupedPos();
						oCurrentGroup.sAccount = sSingleAccount;
						if (oTransfer.bSplitCostCenters)
						{
							oCurrentGroup.sCostCenter = sSingleCostCenter;
							oCurrentGroup.sCostObject = sSingleCostObject;
						}
						colGroup.Add(oCurrentGroup, "", -1, -1);
					}
					cSingleTurnover = oPos.oMember.get_cProp("Turnover", 0.0m);
					cSingleTurnoverTax = Math.Round(Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cSingleTurnover, true), 2);
					cTotalPosTurnover = cTotalPosTurnover + cSingleTurnover;
					cTotalPosTaxValue = cTotalPosTaxValue + cSingleTurnoverTax;
					oCurrentGroup.cNetSum = oCurrentGroup.cNetSum + cSingleTurnover;
					oCurrentGroup.cTaxSum = oCurrentGroup.cTaxSum + cSingleTurnoverTax;
					if (oGroupedPosMax is null)
					{
						oGroupedPosMax = oCurrentGroup;
					}
					else
					{
						if (oCurrentGroup.cTaxSum > oGroupedPosMax.cTaxSum)
						{
							oGroupedPosMax = oCurrentGroup;
						}
					}
				}
			}
			if (colGroup.Count() == 0)
			{
				return colGroup;
			}
			decimal cTemp;

			// Adjust the tax values for rounding errors
			if (cTotalPosTaxValue != oPurchaseTax.cTaxValue)
			{
				cTemp = cTotalPosTaxValue - oPurchaseTax.cTaxValue;
				oGroupedPosMax.cTaxSum = oGroupedPosMax.cTaxSum - cTemp;
			}

			// Adjust the turnover values for rounding errors
			if (oPurchaseOrder.oMember.get_lProp("PriceType", 0) != 0)
			{
				if (cTotalPosTurnover != oPurchaseTax.cTaxBase - oPurchaseTax.cTaxValue)
				{
					cTemp = cTotalPosTurnover - (oPurchaseTax.cTaxBase - oPurchaseTax.cTaxValue);
					oGroupedPosMax.cNetSum = oGroupedPosMax.cNetSum - cTemp;
				}
			}
			else
			{
				if (cTotalPosTurnover != oPurchaseTax.cTaxBase)
				{
					cTemp = cTotalPosTurnover - oPurchaseTax.cTaxBase;
					oGroupedPosMax.cNetSum = oGroupedPosMax.cNetSum - cTemp;
				}
			}
			return colGroup;
		}

		/// <summary>
		/// Fills an account template from revenue codes in three passes. Runs of x take the
		/// position code, y the document code, and z the position code or, if that is empty, the
		/// document code. For each letter the longest run of up to five is found, one leading zero
		/// is removed from the code, and every run of that length is replaced by the code
		/// left-padded with zeros. Example: template "84xxx" with position code "7" gives "84007".
		/// </summary>
		private string msFillRevenueTemplate(ClientInfo oClientInfo, string sRevenueTemplate, string sRevenueCodeOrder, string sRevenueCodePos)
		{
			int lCount;
			string sReplaceChar = "";
			string sRevenueCode = "";
			string sTemplate = sRevenueTemplate;
			for (int i = 1; i <= 3; i++)
			{
				if (i == 1)
				{
					sReplaceChar = "x";
					sRevenueCode = sRevenueCodePos;
				}
				else if (i == 2)
				{
					sReplaceChar = "y";
					sRevenueCode = sRevenueCodeOrder;
				}
				else if (i == 3)
				{
					sReplaceChar = "z";
					sRevenueCode = BasicFunctions.IIf(sRevenueCodePos.bIsNotNullOrEmpty(), sRevenueCodePos, sRevenueCodeOrder);
				}
				lCount = 0;
				// Lengths are tried from five downwards, so the longest run is found. A letter
				// that does not appear leaves lCount 0, and that pass changes nothing.
				for (int j = 5; j >= 1; j += -1)
				{
					if (StringFunctions.InStr(1, sTemplate, new string(Convert.ToChar(sReplaceChar), j), false) != 0)
					{
						lCount = j;
						break;
					}
				}
				// Only one leading zero is stripped: "012" becomes "12", and "0012" becomes "012".
				if (StringFunctions.Left(sRevenueCode, 1) == "0")
					sRevenueCode = StringFunctions.Mid(sRevenueCode, 2);
				if (lCount > 0)
				{
					// A code longer than the run is logged as an error, but the fill still
					// proceeds and keeps only the code's last characters: a run of 2 with code
					// "123" gives "23".
					if (StringFunctions.Len(sRevenueCode) > lCount)
						oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler bei Konten-Erlöscode-Ermittlung") + " " + sRevenueTemplate + " " + sRevenueCode, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
					sTemplate = StringFunctions.Replace(sTemplate, new string(Convert.ToChar(sReplaceChar), lCount), StringFunctions.Right("00000" + sRevenueCode, lCount), true);
				}
			}
			return sTemplate;
		}

		/// <summary>
		/// Writes each payment booking position as its own line. WriteLine supplies the line ending
		/// that the document exports add by hand. Nothing is written when the positions cannot be
		/// built.
		/// </summary>
		private bool mbTransferPayment(ClientInfo oClientInfo, bool bReceived, clsTransfer oTransfer, int lPaymentID, ref string sExternalID)
		{
			Collection colPos;
			sExternalID = "";
			colPos = mcolGetPaymentBookingPos(oClientInfo, bReceived, oTransfer, lPaymentID);
			if (colPos is null)
				return false;
			foreach (BookingPos oPos in colPos)
				oTransfer.oStream.WriteLine(msGetPaymentRow(oClientInfo, oPos));
			sExternalID = "Buchung.txt";
			return true;
		}

		/// <summary>
		/// Builds a payment line in the twelve-field layout of the document lines, with empty cost
		/// center and cost object fields and no optional columns.
		/// </summary>
		private string msGetPaymentRow(ClientInfo oClientInfo, BookingPos oPos)
		{
			FastString oString;
			oString = new FastString();
			mbAppendItem(oClientInfo, oString, oPos.sDate);
			mbAppendItem(oClientInfo, oString, oPos.sOrderNumber);
			mbAppendItem(oClientInfo, oString, oPos.sText);
			mbAppendItem(oClientInfo, oString, oPos.sAccount);
			mbAppendItem(oClientInfo, oString, oPos.sAccount2);
			mbAppendItem(oClientInfo, oString, oPos.sTurnover);
			mbAppendItem(oClientInfo, oString, oPos.sCurrUnit);
			mbAppendItem(oClientInfo, oString, oPos.sTaxKey);
			mbAppendItem(oClientInfo, oString, "");
			mbAppendItem(oClientInfo, oString, "");
			mbAppendItem(oClientInfo, oString, oPos.sCashDiscount);
			mbAppendItem(oClientInfo, oString, oPos.sDueDate);
			return oString.sString;
		}

		/// <summary>
		/// Builds one to three booking lines for one open-item sub row. The first line books the
		/// paid amount between the payment account and the customer or supplier. When cash discount
		/// is not automatic and the row holds a positive discount, two more lines split that
		/// discount into a net part on the cash-discount account and a tax part on the tax account.
		/// Returns null when the row is missing (no error logged) or any account or tax-code lookup
		/// fails.
		/// </summary>
		private Collection mcolGetPaymentBookingPos(ClientInfo oClientInfo, bool bReceived, clsTransfer oTransfer, int lPaymentID)
		{
			Recordset oRS;
			string sTables;
			// bReceived selects the customer-side tables, otherwise the supplier-side ones. Both
			// joins pair the sub row with its main open item.
			if (bReceived)
				sTables = "tdOpenItemsDebtSub s INNER JOIN tdOpenItemsDebtMain m ON s.OpenItemID=m.OpenItemID";
			else
				sTables = "tdOpenItemsCredSub s INNER JOIN tdOpenItemsCredMain m ON s.OpenItemID=m.OpenItemID";
			oRS = DataMethods.grsGetDBRecordset(oClientInfo, "*", sTables, "OpenItemSubID=" + lPaymentID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (oRS.EOF)
				return null;
			// The period of the booking date picks the internal currency when foreign currency is
			// off.
			int lPeriod = Period.glDate2Period(oClientInfo, oRS.get_Fields("BookingDate").dtValue);
			DateTime dtBookingDate = oRS.get_Fields("BookingDate").dtValue;
			BookingPos oPos;
			DateTime dtDate;
			string sNumber, sDate, sDueDate;
			string sCustomerNumber;
			int lTaxKeyTaxCode, lAccount;
			string sAccount, sCounterAccount, sCurrUnit;
			decimal cAmount, cAmountCashDiscount, cCashDiscountTax;
			Collection colPos;
			sNumber = oRS.get_Fields("OpenItemNr").sValue;
			dtDate = oRS.get_Fields("BookingDate").dtValue;
			sDate = msFormatDate(dtDate, oTransfer.sAsciiDateFormat);
			// The DocumentDate goes into the due-date column of every payment line.
			dtDate = oRS.get_Fields("DocumentDate").dtValue;
			sDueDate = msFormatDate(dtDate, oTransfer.sAsciiDateFormat);
			if (bReceived)
				sCustomerNumber = DataMethods.gsGetDBValue(oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" + oRS.get_Fields("CustomerID").lValue, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			else
				sCustomerNumber = DataMethods.gsGetDBValue(oClientInfo, "SupplierNumber", "tdSuppliers", "SupplierID=" + oRS.get_Fields("SupplierID").lValue, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			// Received payments use the sales-side transformation and outgoing ones the
			// purchase-side one, matching the document exports.
			if (bReceived)
				lTaxKeyTaxCode = Tax.glGetTaxKeyTaxCode(oClientInfo, oTransfer.lAppType, oRS.get_Fields("TaxKey").lValue, oRS.get_Fields("BookingDate").dtValue);
			else
				lTaxKeyTaxCode = Tax.glGetTaxKeyTaxCode2(oClientInfo, oTransfer.lAppType, oRS.get_Fields("TaxKey").lValue, oRS.get_Fields("BookingDate").dtValue);
			if (lTaxKeyTaxCode == -1)
			{
				oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Die Steuercodetransformation für Schlüssel '$1' ist nicht angelegt").Replace("$1", oRS.get_Fields("TaxKey").sValue), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
				return null;
			}
			if (oTransfer.bUseForeignCurrency)
				sCurrUnit = oRS.get_Item("CurrUnitExternal").sValue;
			else
				sCurrUnit = Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);
			// The row's own AccountID wins. A value of 0 falls back to the division's
			// AccountReceivedPayments or AccountPayments setting, and an unresolved account number
			// rejects the payment.
			lAccount = oRS.get_Fields("AccountID").lValue;
			if (lAccount == 0)
				lAccount = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting=" + BasicFunctions.IIf(bReceived, "AccountReceivedPayments", "AccountPayments").gs2Sql() + " AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
			sCounterAccount = DataMethods.gsGetDBValue(oClientInfo, "AccountNumber", "tdImpersonalAccounts", "AccountID=" + lAccount, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (sCounterAccount.bIsNullOrEmpty())
			{
				oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Kein Standardkonto für die Verbuchung der Zahlung angegeben."), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
				return null;
			}
			cAmount = oRS.get_Fields("Payed").cValue;
			// Without bUseForeignCurrency, amount and discount are converted from CurrUnitExternal
			// at the booking date. Unlike the document exports, no explicit rate is passed.
			if (!oTransfer.bUseForeignCurrency)
				cAmount = Currencies.gcCurrConvert(oClientInfo, cAmount, dtBookingDate, oRS.get_Fields("CurrUnitExternal").sValue, 0, "", 0, true);
			cAmountCashDiscount = oRS.get_Fields("CashDiscount").cValue;
			if (!oTransfer.bUseForeignCurrency)
				cAmountCashDiscount = Currencies.gcCurrConvert(oClientInfo, cAmountCashDiscount, dtBookingDate, oRS.get_Fields("CurrUnitExternal").sValue, 0, "", 0, true);
			oPos = new BookingPos();
			oPos.sDate = sDate;
			oPos.sDueDate = sDueDate;
			oPos.sOrderNumber = sNumber;
			oPos.sText = BasicFunctions.IIf(bReceived, "Zahlungseingang", "Zahlungsausgang");
			// For received payments the payment account is first and the customer second; for
			// outgoing payments the order is reversed. The split lines below follow the same rule.
			if (bReceived)
			{
				oPos.sAccount = sCounterAccount;
				oPos.sAccount2 = sCustomerNumber;
			}
			else
			{
				oPos.sAccount = sCustomerNumber;
				oPos.sAccount2 = sCounterAccount;
			}
			oPos.sTurnover = msCurrFormat(oTransfer, cAmount);
			oPos.sCurrUnit = sCurrUnit;
			// With bPaymentNoTaxKey the tax-key column stays unset on every payment line.
			if (!oTransfer.bPaymentNoTaxKey)
				oPos.sTaxKey = Convert.ToString(lTaxKeyTaxCode);
			// With bCashDiscountAutomatic the discount goes into the cash-discount column of the
			// single line, and no split lines are added.
			if (oTransfer.bCashDiscountAutomatic)
				oPos.sCashDiscount = msCurrFormat(oTransfer, cAmountCashDiscount);
			colPos = new Collection();
			colPos.Add(oPos, "", -1, -1);
			// The positive check uses the stored discount before conversion, while the split
			// amounts use the converted value.
			if (!oTransfer.bCashDiscountAutomatic && oRS.get_Fields("CashDiscount").cValue > 0)
			{
				// The tax part is computed from the discount with the row's tax key, and the net
				// line gets the rest. Example: a discount of 11.90 with a computed tax of 1.90
				// yields a 10.00 line on the cash-discount account and a 1.90 line on the tax
				// account.
				cCashDiscountTax = Tax.gcGetTaxValue2(oClientInfo, oRS.get_Fields("TaxKey").lValue, cAmountCashDiscount, false);
				if (bReceived)
					lAccount = TaxKeysTaxCodes.glGetCashDiscountAccount(oClientInfo, true, oRS.get_Fields("TaxKey").lValue, oClientInfo.oClientProperties.lDivisionNr);
				else
					lAccount = TaxKeysTaxCodes.glGetCashDiscountAccount(oClientInfo, false, oRS.get_Fields("TaxKey").lValue, oClientInfo.oClientProperties.lDivisionNr);
				sAccount = DataMethods.gsGetDBValue(oClientInfo, "AccountNumber", "tdImpersonalAccounts", "AccountID=" + lAccount, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
				if (sAccount.bIsNullOrEmpty())
				{
					oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Kein Skonto-Konto für die Verbuchung der Zahlung angegeben."), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
					return null;
				}
				oPos = new BookingPos();
				oPos.sDate = sDate;
				oPos.sDueDate = sDueDate;
				oPos.sOrderNumber = sNumber;
				oPos.sText = BasicFunctions.IIf(bReceived, "Zahlungseingang", "Zahlungsausgang");
				if (bReceived)
				{
					oPos.sAccount = sAccount;
					oPos.sAccount2 = sCustomerNumber;
				}
				else
				{
					oPos.sAccount = sCustomerNumber;
					oPos.sAccount2 = sAccount;
				}
				oPos.sTurnover = msCurrFormat(oTransfer, cAmountCashDiscount - cCashDiscountTax);
				oPos.sCurrUnit = sCurrUnit;
				if (!oTransfer.bPaymentNoTaxKey)
					oPos.sTaxKey = Convert.ToString(lTaxKeyTaxCode);
				colPos.Add(oPos, "", -1, -1);
				if (bReceived)
					lAccount = TaxKeysTaxCodes.glGetTaxAccount(oClientInfo, true, oRS.get_Fields("TaxKey").lValue, oClientInfo.oClientProperties.lDivisionNr);
				else
					lAccount = TaxKeysTaxCodes.glGetTaxAccount(oClientInfo, false, oRS.get_Fields("TaxKey").lValue, oClientInfo.oClientProperties.lDivisionNr);
				sAccount = DataMethods.gsGetDBValue(oClientInfo, "AccountNumber", "tdImpersonalAccounts", "AccountID=" + lAccount, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
				if (sAccount.bIsNullOrEmpty())
				{
					oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Kein Steuer-Konto für die Verbuchung der Zahlung angegeben."), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
					return null;
				}
				oPos = new BookingPos();
				oPos.sDate = sDate;
				oPos.sDueDate = sDueDate;
				oPos.sOrderNumber = sNumber;
				oPos.sText = BasicFunctions.IIf(bReceived, "Zahlungseingang", "Zahlungsausgang");
				if (bReceived)
				{
					oPos.sAccount = sAccount;
					oPos.sAccount2 = sCustomerNumber;
				}
				else
				{
					oPos.sAccount = sCustomerNumber;
					oPos.sAccount2 = sAccount;
				}
				oPos.sTurnover = msCurrFormat(oTransfer, cCashDiscountTax);
				oPos.sCurrUnit = sCurrUnit;
				if (!oTransfer.bPaymentNoTaxKey)
					oPos.sTaxKey = Convert.ToString(lTaxKeyTaxCode);
				colPos.Add(oPos, "", -1, -1);
			}
			return colPos;
		}

		/// <summary>
		/// Writes a two-digit day, a two-digit month and the year. Format "1" separates them with
		/// dots; any other value, empty included, writes them without separators. Example: day 5
		/// and month 3 become "05" and "03". The "00" pattern only pads, so the year keeps all its
		/// digits.
		/// </summary>
		private string msFormatDate(DateTime dtDate, string sFormat)
		{
			string sRetOut = "";
			switch (sFormat)
			{
				case "1":
					sRetOut = StringFunctions.Format(DataTypeFunctions.Day(dtDate), "00") + "." + StringFunctions.Format(DataTypeFunctions.Month(dtDate), "00") + "." + StringFunctions.Format(DataTypeFunctions.Year(dtDate), "00");
					break;
				default:
					sRetOut = StringFunctions.Format(DataTypeFunctions.Day(dtDate), "00") + StringFunctions.Format(DataTypeFunctions.Month(dtDate), "00") + StringFunctions.Format(DataTypeFunctions.Year(dtDate), "00");
					break;
			}
			return sRetOut;
		}

		/// <summary>
		/// Formats an amount with exactly two decimals and removes the current culture's group
		/// separator. It then puts the configured decimal sign, "." by default, in place of the
		/// culture's decimal separator. Example: 1234.5 under a culture with "," as decimal
		/// separator gives "1234,50", then "1234.50".
		/// </summary>
		private string msCurrFormat(clsTransfer oTransfer, decimal cAmount)
		{
			string sDecimalSign = oTransfer.sDecimalSign;
			if (sDecimalSign.bIsNullOrEmpty())
				sDecimalSign = ".";
			string sRet = StringFunctions.Format(cAmount, "0.00");
			sRet = StringFunctions.Replace(sRet, System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyGroupSeparator, "", true);
			sRet = StringFunctions.Replace(sRet, System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator, sDecimalSign, true);
			return sRet;
		}
	}
}
