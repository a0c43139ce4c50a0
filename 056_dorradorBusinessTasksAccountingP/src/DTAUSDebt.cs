/*
 * Builds a DTAUS direct-debit file for one payment batch when a payment event fires, and stores
 * the file and a summary on the batch row. OnBefore validates the sender's bank data and writes a
 * 128-character A header. It then walks every batch position, checks each customer's bank data and
 * writes one C record for it. Last comes an E trailer holding the count, amount and checksum
 * totals. Only after all records are built does it update tdPaymentDebtBatches with the binary
 * content, a file name and an XML summary that DTAUSReportDebt reads to print a cover sheet.
 */
using System;

using dorrador.Sys;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;

using dorrador.BusinessTasks;


namespace dorrador.BusinessTasks.Accounting.PaymentProposal
{
	
	public class DTAUSDebt : ISysEvents2
	{
		/// <summary>
		/// Nothing happens after the event; all checks and output happen in OnBefore, where bCancel
		/// can stop the operation.
		/// </summary>
		public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
		{			
		}	
		
		/// <summary>
		/// Any validation failure adds a translated error, sets bCancel and returns at once, so no
		/// partial file is ever stored. Apart from a missing parameter object, each failure also
		/// sets the "Error" property on the parameter object.
		/// </summary>
		public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams,  object oParam, ref bool bCancel, ref string sMsg)
		{

			DynamicObject oDyn;
			int lBatchID;
			BinMemoryStream sOutputContent;
			int lPos;
			string sBLZ;
			string sKto;
			DateTime dtToday;
			string sBatchNumber;
			string sOwnerBank;
			string sBLZCust;
			string sKtoCust;
			string sNameCust;
			Recordset grsPos;
			Recordset grsCustomerBank;
			int lPosCount;
			Int64 lPosCountBLZ;
			Int64 lPosCountKto;
			Int64 lPosCountRechSum;
			int lAmt;
			string sCustomerNumber;
			string sText;
			string sFilterPosCustomer;
			FastString sReportData;

			
			// An explicit cast, so a parameter of another type throws instead of producing null;
			// only a null oParam reaches the error branch.
			oDyn = (DynamicObject) oParam;
			if (oDyn==null)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "DTAUS: Fehler bei der Parameterübergabe."));
				bCancel = true;
				return;
			}

			// Only output type 1 produces a DTAUS file; any other type leaves the batch untouched
			// and does not cancel.
			if (oDyn.get_lProp("OutputType", 0) != 1) return;
		
			lBatchID = oDyn.get_lProp("BatchID", 0);

			sOutputContent = new BinMemoryStream();

			// The sender's bank code must be exactly 8 characters once spaces are removed; unlike
			// the customer's code, it is not checked for digits.
			sBLZ = DataMethods.gsGetDBValue(oClientInfo, "BankNumber", "tdBankAccounts","BankAccountID="+oDyn.get_lProp("BankAccountID", 0), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData); 
			sBLZ = StringFunctions.Replace(sBLZ, " ", "");
			if (StringFunctions.Len(sBLZ)!=8)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "DTAUS: Die Bankleitzahl ist nicht korrekt angegeben (8 Stellen).")); 
				oDyn.set_Prop("Error",true);
				bCancel = true;
				return;
			}				
			
			sKto = DataMethods.gsGetDBValue(oClientInfo, "AccountNumber", "tdBankAccounts","BankAccountID="+oDyn.get_lProp("BankAccountID", 0), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData); 
			sKto = StringFunctions.Replace(sKto, " ", "");			
			if(StringFunctions.Len(sKto)<1)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "DTAUS: Die Kontonummer ist nicht korrekt angegeben.")); 
				oDyn.set_Prop("Error",true);
				bCancel = true;
				return;
			}				
			// Left-pads to 10 digits, e.g. "12345" becomes "0000012345"; a longer number keeps
			// only its last 10 characters.
			sKto = StringFunctions.Right("0000000000"+sKto, 10);

			// The booking date is only validated here; the header and the report both use today's
			// date instead.
			if (!DataTypeFunctions.gbDate(oDyn.get_dtProp("BookingDate")))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "DTAUS: Ungültiges Buchungsdatum angegeben.")); 
				oDyn.set_Prop("Error", true);
				bCancel = true;
				return;
			}	

			dtToday = DateTime.Today;
		
			sBatchNumber = DataMethods.gsGetDBValue(oClientInfo, "BatchNumber", "tdPaymentDebtBatches", "BatchID="+lBatchID, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData); 	
			sBatchNumber = StringFunctions.Left(sBatchNumber+"         ", 10);

			// The sender name comes from the DatabaseDesc property, is converted like customer
			// names, then padded or cut to exactly 27 characters.
			sOwnerBank = msConvertName(oClientInfo, GeneralProperties.gsGetGeneralProperty(oClientInfo, "DatabaseDesc"));
			sOwnerBank = StringFunctions.Left(sOwnerBank+new string(Convert.ToChar(" "), 27), 27);
			
			// Header schreiben
			sOutputContent.Write("0128", false);
			// Header fields add up to exactly 128 characters, matching the length prefix; every
			// padded value must keep its width or all later offsets shift.
			sOutputContent.Write("A", false);
			sOutputContent.Write("GK", false);
			sOutputContent.Write(sBLZ, false);
			for(lPos=1; lPos<=8; lPos++) sOutputContent.Write("0", false);
			sOutputContent.Write(sOwnerBank, false);					
			sOutputContent.Write(dtToday.ToString("ddMMyy"), false);
			for(lPos=1; lPos<=4; lPos++) sOutputContent.Write(" ", false);	
			sOutputContent.Write(sKto, false);
			for(lPos=1; lPos<=10; lPos++) sOutputContent.Write("0", false);	
			for(lPos=1; lPos<=15; lPos++) sOutputContent.Write(" ", false);	
			for(lPos=1; lPos<=8; lPos++) sOutputContent.Write(" ", false);	
			for(lPos=1; lPos<=24; lPos++) sOutputContent.Write(" ", false);																						
			sOutputContent.Write("1", false);
			
			
			lPosCount = 0;
			lPosCountKto = 0;
			lPosCountBLZ = 0;
			lPosCountRechSum = 0;

			// Running totals start at zero, so an empty batch still yields a valid header and an E
			// record with zero count and sums.
			grsPos = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPaymentDebtBatchPos","BatchID="+lBatchID, "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData); 
			while (!grsPos.EOF) 
			{
								
				// The customer number is only used to identify the customer in error messages.
				sCustomerNumber = DataMethods.gsGetDBValue(oClientInfo, "c.CustomerNumber", 
					" tdCustomers c " +
					" INNER JOIN tdOpenItemsDebtMain o ON o.CustomerID=c.CustomerID ", 
					"o.OpenItemID="+grsPos["OpenItemID"].lValue, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData); 
				
				// A position whose CustomerBankID finds no tdBankData row cancels the whole batch.
				grsCustomerBank = DataMethods.grsGetDBRecordset(oClientInfo, "BankNumber,BankAccountNumber,BankAccountOwner", "tdBankData","BankDataID="+grsPos["CustomerBankID"].lValue, 
						"", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData); 
				if (grsCustomerBank.EOF) 
				{
					oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "DTAUS: Keine Kundenbank angegeben.")+" "+sCustomerNumber);
					oDyn.set_Prop("Error",true);
					bCancel = true;
					return;
				}
				
				sBLZCust = StringFunctions.Replace(grsCustomerBank["BankNumber"].sValue," ","");
				sKtoCust = StringFunctions.Replace(grsCustomerBank["BankAccountNumber"].sValue," ","");
				sNameCust = grsCustomerBank["BankAccountOwner"].sValue;
				// If the account owner is blank, the name falls back to Name1 of the customer's
				// address, reached through the open item.
				if (sNameCust.bIsNullOrEmpty()) sNameCust = DataMethods.gsGetDBValue(oClientInfo, "a.Name1", 
					"tdAddresses a" +
					" INNER JOIN tdCustomers c ON a.AddressID=c.AddressID  " +
					" INNER JOIN tdOpenItemsDebtMain o ON o.CustomerID=c.CustomerID ", 
					"o.OpenItemID="+grsPos["OpenItemID"].lValue, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData); 
				sNameCust = msConvertName(oClientInfo, sNameCust);
				
				// Checked after conversion because stripping characters in msConvertName can leave
				// an empty name.
				if (sNameCust.bIsNullOrEmpty())
				{
					oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "DTAUS: Fehler beim Ermitteln des Empfängernamens.")+ " "+sCustomerNumber);
					oDyn.set_Prop("Error",true);
					bCancel = true;
					return;
				}
				
				// The customer's bank code must be 8 numeric characters; the account number must
				// be numeric and non-empty, then is padded like the sender's.
				if (StringFunctions.Len(sBLZCust) != 8 || !DataTypeFunctions.IsNumeric(sBLZCust))
				{
					oClientInfo.oErrors.bAdd(
						Dictionary.gsTranslate(oClientInfo, "DTAUS: Die Bankleitzahl des Empfängers ist nicht korrekt angegeben.")+" "+ sNameCust+" "+ sCustomerNumber);
					oDyn.set_Prop("Error",true);
					bCancel = true;
					return;
				}

				if (StringFunctions.Len(sKtoCust)<1 || !DataTypeFunctions.IsNumeric(sKtoCust))
				{
					oClientInfo.oErrors.bAdd(
						Dictionary.gsTranslate(oClientInfo, "DTAUS: Die Kontonummer des Empfängers ist nicht korrekt angegeben.")+" "+ sNameCust+" "+sCustomerNumber);
					oDyn.set_Prop("Error",true);
					bCancel = true;
					return;
				}
								
				sKtoCust = StringFunctions.Right("0000000000"+sKtoCust, 10); 
				
				sText = grsPos["PaymentDesc"].sValue;
				// Without a payment description the open item number becomes the purpose text.
				if (sText.bIsNullOrEmpty()) sText = DataMethods.gsGetDBValue(oClientInfo, "OpenItemNr", "tdOpenItemsDebtMain","OpenItemID="+grsPos["OpenItemID"].lValue, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				
				if (grsPos["CurrUnit"].sValue != "EUR")
				{
					oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "DTAUS: Es können nur Euro-Beträge übergeben werden.")+" "+sCustomerNumber);
					oDyn.set_Prop("Error",true);
					bCancel = true;
					return;
				}
				
				// The stored amount is negated and turned into cents, e.g. a PaymentAmount of
				// -12.34 becomes 1234.
				lAmt = DataTypeFunctions.glCInt(-1*grsPos["PaymentAmount"].cValue*100);
				
				if (mbReplaceDesc(oClientInfo)) sText = msConvertName(oClientInfo, sText);
				
				// Padding with 82 spaces lets each Mid call return a full 27 characters; text
				// beyond 81 characters is dropped. E.g. "INV 4711" fills sText1 with 19 trailing
				// spaces and leaves sText2 and sText3 blank.
				sText = sText+new string(Convert.ToChar(" "), 82);
				string sText1= StringFunctions.Mid(sText, 1, 27);
				string sText2 = StringFunctions.Mid(sText, 28, 27);
				string sText3 = StringFunctions.Mid(sText, 55, 27);
				
				// C-Satz erzeugen
				sOutputContent.Write("0245", false);
				// The C record fields add up to 256 characters, two blocks of 128; keep that total
				// when changing any width.
				sOutputContent.Write("C", false);
				for(lPos=1; lPos<=8; lPos++) sOutputContent.Write("0", false);
				sOutputContent.Write(sBLZCust, false);
				sOutputContent.Write(sKtoCust, false);
				for(lPos=1; lPos<=13; lPos++) sOutputContent.Write("0", false);
				sOutputContent.Write("51", false);
				sOutputContent.Write("000", false);								
				sOutputContent.Write(" ", false);
				for(lPos=1; lPos<=11; lPos++) sOutputContent.Write("0", false);
				sOutputContent.Write(sBLZ, false);
				sOutputContent.Write(sKto, false);
				// Amount in cents, zero-padded to 11 digits, e.g. 1234 becomes "00000001234".
				sOutputContent.Write(StringFunctions.Right("00000000000"+lAmt, 11), false);
				for(lPos=1; lPos<=3; lPos++) sOutputContent.Write(" ", false);
				sOutputContent.Write(StringFunctions.Left(sNameCust+new string(Convert.ToChar(" "), 27), 27), false);
				for(lPos=1; lPos<=8; lPos++) sOutputContent.Write(" ", false);
				sOutputContent.Write(sOwnerBank, false);
				sOutputContent.Write(sText1, false);
				sOutputContent.Write("1", false);
				for(lPos=1; lPos<=2; lPos++) sOutputContent.Write(" ", false);
				sOutputContent.Write("02", false);
				sOutputContent.Write("02", false);
				sOutputContent.Write(sText2, false);
				sOutputContent.Write("02", false);
				sOutputContent.Write(sText3, false);						
				for(lPos=1; lPos<=11; lPos++) sOutputContent.Write(" ", false);
												
				// Count, amount sum and the sums of customer bank codes and padded account numbers
				// feed both the E record and the XML summary.
				lPosCount++;
				
				lPosCountRechSum += lAmt;
				lPosCountBLZ += Convert.ToInt64(sBLZCust);
				lPosCountKto += Convert.ToInt64(sKtoCust);
				
				grsPos.MoveNext();
			}
			
				// E-Satz 
				sOutputContent.Write("0128", false);
				// The trailer fields add up to 128 characters; Right keeps only the last 17 or 13
				// digits if a total grows wider than its field.
				sOutputContent.Write("E", false);
				for(lPos=1; lPos<=5; lPos++) sOutputContent.Write(" ", false);
				sOutputContent.Write(StringFunctions.Right("0000000"+lPosCount, 7), false);
				for(lPos=1; lPos<=13; lPos++) sOutputContent.Write("0", false);
				sOutputContent.Write(StringFunctions.Right("00000000000000000"+lPosCountKto, 17), false);
				sOutputContent.Write(StringFunctions.Right("00000000000000000"+lPosCountBLZ, 17), false);
				sOutputContent.Write(StringFunctions.Right("0000000000000"+lPosCountRechSum, 13), false);
				for(lPos=1; lPos<=51; lPos++) sOutputContent.Write(" ", false);
			
			// All database writes happen here, after the whole file is built, so an earlier cancel
			// leaves the batch row unchanged.
			sFilterPosCustomer = "BatchID="+lBatchID;
			DataMethods2.glDBUpdate(oClientInfo, "tdPaymentDebtBatches", "OutputType=1, BankAccountID ="+oDyn.get_lProp("BankAccountID", 0), sFilterPosCustomer);
			DataMethods2.gbUpdateBinary(oClientInfo, "tdPaymentDebtBatches", "OutputContent", sOutputContent.ToArray(), sFilterPosCustomer);								
			sBatchNumber = StringFunctions.Replace(sBatchNumber, " ", "");
			if (sBatchNumber.bIsNullOrEmpty())  sBatchNumber="DTAUS";
			// File name is the batch number without spaces, at most 8 characters plus ".txt", e.g.
			// "BATCH 17" becomes "BATCH17.txt" and "PAYMENTRUN01" becomes "PAYMENTR.txt"; an empty
			// number gives "DTAUS.txt".
			sBatchNumber = StringFunctions.Left(sBatchNumber, 8)+".txt";
			DataMethods2.glDBUpdate(oClientInfo, "tdPaymentDebtBatches", "OutputFileName="+DataTools.gsStr2Sql(sBatchNumber), sFilterPosCustomer);
			
			// SumEUR holds cents; DTAUSReportDebt divides by 100 when printing.
			sReportData  = new FastString();
			sReportData.bAppend("<OutputReportData>"+StringFunctions.vbCrLf());
			sReportData.bAppend("<BatchNumber>");
			// Re-read from the database, so the tag gets the unpadded batch number rather than the
			// padded local copy.
			sReportData.bAppend(DataMethods.gsGetDBValue(oClientInfo, "BatchNumber", "tdPaymentDebtBatches", sFilterPosCustomer, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)); 
			sReportData.bAppend("</BatchNumber>"+StringFunctions.vbCrLf());
			sReportData.bAppend("<BookingDate>");
			sReportData.bAppend(dtToday.ToString("ddMMyy"));
			sReportData.bAppend("</BookingDate>"+StringFunctions.vbCrLf());
			sReportData.bAppend("<Count>");
			sReportData.bAppend(lPosCount);
			sReportData.bAppend("</Count>"+StringFunctions.vbCrLf());
			sReportData.bAppend("<SumEUR>");
			sReportData.bAppend(lPosCountRechSum.ToString());
			sReportData.bAppend("</SumEUR>"+StringFunctions.vbCrLf());
			sReportData.bAppend("<ChecksumKto>");
			sReportData.bAppend(lPosCountKto.ToString());
			sReportData.bAppend("</ChecksumKto>"+StringFunctions.vbCrLf());
			sReportData.bAppend("<ChecksumBLZ>");
			sReportData.bAppend(lPosCountBLZ.ToString());
			sReportData.bAppend("</ChecksumBLZ>"+StringFunctions.vbCrLf());
			sReportData.bAppend("<BLZ>");
			sReportData.bAppend(sBLZ);
			sReportData.bAppend("</BLZ>"+StringFunctions.vbCrLf());
			sReportData.bAppend("<Kto>");
			sReportData.bAppend(sKto);
			sReportData.bAppend("</Kto>"+StringFunctions.vbCrLf());
			sReportData.bAppend("</OutputReportData>"+StringFunctions.vbCrLf());			

			DataMethods2.gbUpdateMemo(oClientInfo, "tdPaymentDebtBatches", "OutputReportData", sReportData.sString, sFilterPosCustomer);																		
		}
		
		public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams,  object oParam, ref string sMsg)
		{
		}
		
		/// <summary>
		/// Per-division switch, default false, deciding whether purpose texts get the same
		/// conversion as names.
		/// </summary>
		private bool mbReplaceDesc(ClientInfo oClientInfo)
		{
			return GeneralProperties.gbGetGeneralProperty(oClientInfo, "DTAUS_Replace_DescText", false, oClientInfo.oClientProperties.lDivisionNr, 0);
		}
		
		/// <summary>
		/// Uppercases the name, then applies character rules chosen by the division's
		/// DTAUS_Replace_Chars property.
		/// </summary>
		private string msConvertName(ClientInfo oClientInfo, string sName)
		{
			sName = StringFunctions.UCase(sName);
			
			int lReplace;
			// -1 spells umlauts and ß out as two letters; 2 maps them to single characters with
			// codes 92, 93, 91 and 126; 0 returns the uppercased name as is.
			lReplace = GeneralProperties.glGetGeneralProperty(oClientInfo, "DTAUS_Replace_Chars", null, oClientInfo.oClientProperties.lDivisionNr, 0);
			if (lReplace == -1)
			{
				sName = StringFunctions.Replace(sName, "Ö", "OE");
				sName = StringFunctions.Replace(sName, "Ä", "AE");
				sName = StringFunctions.Replace(sName, "Ü", "UE");
				sName = StringFunctions.Replace(sName, "ß", "SS");
			} 
			else if (lReplace == 2)
			{
				sName = StringFunctions.Replace(sName, "Ö", StringFunctions.Chr(92));
				sName = StringFunctions.Replace(sName, "Ü", StringFunctions.Chr(93));
				sName = StringFunctions.Replace(sName, "Ä", StringFunctions.Chr(91));
				sName = StringFunctions.Replace(sName, "ß", StringFunctions.Chr(126));
			}
				
			// For any nonzero setting, characters with code 129 or above are dropped, so with
			// setting 1 an unreplaced umlaut disappears, while with -1 "MÜLLER" becomes "MUELLER"
			// and loses nothing.
			if (lReplace != 0)
			{
				char[] lVal;
				int lPos;
				char lVal1;
				lVal = sName.ToCharArray();
				FastString sName1 = new FastString();
				for(lPos=0; lPos<=lVal.Length-1; lPos++)
				{
					lVal1 = lVal[lPos];
					if (StringFunctions.Asc(lVal1) < 129) sName1.bAppend(lVal1);
				}
				sName = sName1.sString;
			}
			
			return sName;
		}

	}
}
