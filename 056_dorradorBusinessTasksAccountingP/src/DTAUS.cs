/*
 * Builds a DTAUS collective credit transfer file for one payment batch inside the OnBefore event,
 * but only when the dynamic parameter object asks for OutputType 1. OnBefore reads the submitter
 * bank account, then writes into a BinMemoryStream one A record, one C record per row of
 * tdPaymentBatchPos and a closing E record. While doing so it sums the payment count, the cents,
 * the recipient bank codes and the recipient account numbers. Only after every record is built
 * does it store the bytes, a file name and an XML summary on the tdPaymentBatches row. Any failed
 * check before that adds a message, sets the Error property, cancels and writes nothing.
 * msConvertName normalises every name, and also the purpose text when mbReplaceDesc allows it.
 */
namespace dorrador.BusinessTasks.Accounting.PaymentProposal
{
   using System;
   using dorrador.Sys.Data;
   using dorrador.Sys.Tools;
   using dorrador.Sys.Xml;
   using dorrador.Sys.Main;

   // Hilfsklasse für die DTAUS-Erstellung
   public class DTAUS : ISysEvents2
	{
      #region ISysEvents2-Methods

      // from: ISysEvents2
      public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
      {
      }

      // from: ISysEvents   
      public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
      {
         #region "Prüfungen"
         // Die Parameter werden im Dynamischen Objekt übergeben
         DynamicObject oPara = (DynamicObject)oParam;
         // The cast gives null when no parameter object is passed; there is then no oPara to flag
         // Error on, so only the message and the cancel are set.
         if (oPara == null)
         {
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "DTAUS: Fehler bei der Parameterübergabe."));
            bCancel = true;
            return;
         }
         // Any other output type is left alone: returning without setting bCancel lets the event
         // go on untouched.
         if (oPara.get_lProp("OutputType", 0) != 1)
         {
            return;
         }
         // Parameter einlesen:
         int BatchID = oPara.get_lProp("BatchID", 0);
         #endregion
         #region "Generelle Daten für allg. Satz A und End-Satz E auslesen"
         // The whole file is collected in memory and persisted only in the database-update region,
         // so every early return leaves the batch row unchanged.
         BinMemoryStream bms = new BinMemoryStream();
         int lLp;
         // Erstellungsdatum der Datei
         DateTime dToday = DateTime.Today;
         // Absenderbank
         string sAbsBLZ;
         // BankAccountID selects the submitter account; its bank code must be exactly 8 characters
         // once spaces are removed, e.g. "100 200 30" becomes "10020030".
         sAbsBLZ = DataMethods.gsGetDBValue(oClientInfo, "BankNumber", "tdBankAccounts", "BankAccountID=" + oPara.get_lProp("BankAccountID", 0), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
         sAbsBLZ = StringFunctions.Replace(sAbsBLZ, " ", "", true);
         if (StringFunctions.Len(sAbsBLZ) != 8)
         {
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "DTAUS: Die Bankleitzahl ist nicht korrekt angegeben (8 Stellen)."));
            oPara.set_Prop("Error", true);
            bCancel = true;
            return;
         }
         string sAbsKtonr;
         sAbsKtonr = DataMethods.gsGetDBValue(oClientInfo, "AccountNumber", "tdBankAccounts", "BankAccountID=" + oPara.get_lProp("BankAccountID", 0),  "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
         sAbsKtonr = StringFunctions.Replace(sAbsKtonr, " ", "", true);
         // The submitter account number is only checked for being non-empty, unlike the recipient
         // numbers below, which must also be numeric.
         if (StringFunctions.Len(sAbsKtonr) < 1)
         {
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "DTAUS: Die Kontonummer ist nicht korrekt angegeben."));
            oPara.set_Prop("Error", true);
            bCancel = true;
            return;
         }
         // Left-padded with zeros to 10 digits, e.g. "1234567" becomes "0001234567"; a longer
         // number keeps only its last 10 digits.
         sAbsKtonr = StringFunctions.Right("0000000000" + sAbsKtonr, 10);
         // Buchungsdatum
         if (!DataTypeFunctions.gbDate(oPara.get_dtProp("BookingDate", DateTime.MinValue)))
         {
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "DTAUS: Ungültiges Buchungsdatum angegeben."));
            oPara.set_Prop("Error", true);
            bCancel = true;
            return;
         }
         DateTime dBookingDate;
         dBookingDate = oPara.get_dtProp("BookingDate", DateTime.MinValue);
         #endregion
         #region "Beleg A-Satz"
         string sBatchNumberSender;
         // The batch number is padded to 10 characters here but is not written into the A record;
         // with its spaces removed again, it becomes the output file name at the end.
         sBatchNumberSender = DataMethods.gsGetDBValue(oClientInfo, "BatchNumber","tdPaymentBatches","BatchID=" + BatchID.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
         sBatchNumberSender = StringFunctions.Left(sBatchNumberSender + "         ",10); 	//10 Stellen für Beleg
         // --------- Name des Absenders kommt aus der Datenbank-Beschreibung ---------------
         string sAbsSectionName;
         // The submitter name comes from the DatabaseDesc general property, is converted and then
         // padded or cut to exactly 27 characters; every C record reuses it unchanged as the
         // principal's name.
         sAbsSectionName = msConvertName(oClientInfo, GeneralProperties.gsGetGeneralProperty(oClientInfo, "DatabaseDesc", null, 0, PublicEnums.wfConvLevel.DivisionConvLevel));
         sAbsSectionName = StringFunctions.Left(sAbsSectionName + new string(Convert.ToChar(" "), 27), 27);
         // --------------------------------------------------------------------------
         // A-Satz
         bms.Write("0128", false);							// 'Datensatzlänge' ----- '4 0128 'A 4         1 - 4
         bms.Write("A", false);							// 'Fester Inhalt ' 'A 1         5 - 5
         bms.Write("GK", false);							// 'Fester Inhalt ' 'A 2         6 - 7
         bms.Write(sAbsBLZ, false);						//			'Bank des Einreichers' 'N 8         8 - 15
         for (lLp = 1; lLp <= 8; lLp++)
         {
            bms.Write("0", false);                  //' 8 Zeichen sind immer 0 ohne Aussagekraft
         }
         bms.Write(sAbsSectionName, false);       //				'Name des Auf/Einreichers'  'A 27 25 - 51
         // The creation date is always today's date, written as six digits day-month-year.
         bms.Write(dToday.ToString("ddMMyy"), false);// '		'Erstellungsdatum' 'N 6
         for (lLp = 1; lLp <= 4;lLp++)
         {
            bms.Write(" ", false);                   //' 4 Leerstellen
         }
         bms.Write(sAbsKtonr, false);             //'	'Konto des Einreichers' 'N 10 62 - 71
         for (lLp = 1; lLp <= 10; lLp++)
         {
            bms.Write("0", false);                  //' 10 Zeichen sind immer 0 ohne Aussagekraft
         }
         for (lLp = 1; lLp <= 15;lLp++)
         {
            //' 15 Leerstellen für Bemerkungen
            bms.Write(" ", false);
         }
         for (lLp = 1; lLp <= 8; lLp++)
         {
            //' 8 Leerstellen für Reserve
            bms.Write(" ", false);
         }
         for (lLp = 1; lLp <= 24; lLp++)
         {
            //' 24 Leerstellen für Bemerkungen
            bms.Write(" ", false);
         }
         // ' zuletzt EURO-Schlüssel
         bms.Write("1", false);                      //' GHK1 '---------------
         // Running totals for the E record and the XML summary, each advanced once per written C
         // record.
         int lNumCOrders;
         long lBankCount;
         long lKtoCount;
         long lSumCount;
         lNumCOrders = 0;
         lBankCount = 0;
         lKtoCount = 0;
         lSumCount = 0;
         #endregion
         #region "C-Sätze"
         Recordset rsPymt;
         // Each position row of the batch yields one C record; the first row that fails a check
         // aborts the whole file.
         rsPymt = DataMethods.grsGetDBRecordset(oClientInfo, "*","tdPaymentBatchPos","BatchID=" + BatchID.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
         while (!rsPymt.EOF)
         {
            string sEmpfBankName;
            // The supplier number is looked up through the open item only so that error messages
            // can name the supplier.
            var strSupNr = DataMethods.gsGetDBValue(oClientInfo, "s.SupplierNumber"
                                                             , " tdSuppliers s "
                                                            + " INNER JOIN tdOpenItemsCredMain o "
                                                            + "    ON o.SupplierID=s.SupplierID"
                                                            , "o.OpenItemID=" + rsPymt["OpenItemID"].lValue,"",
                                                            Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            //'  Empfängerbankdaten holen
            var rsBankData = DataMethods.grsGetDBRecordset(oClientInfo, "BankNumber,BankAccountNumber,BankAccountOwner",
                                                                        "tdBankDataS", 
                                                                        "BankDataID=" + rsPymt["SupplierBankID"].lValue,
                                                                        "",
                                                                        "", 
                                                                        Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // SupplierBankID points into tdBankDataS; a position without a matching bank row
            // aborts the file.
            if (rsBankData.EOF)
            {	// Wenn es für die Kreditoren keine Empfängerbank gibt, wird ein Fehler generiert
               oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "DTAUS: Keine Lieferantenbank angegeben.")
                                                                               + " " + strSupNr);
               oPara.set_Prop("Error", true);
               bCancel = true;
               return;
            }
            string empfBLZ;
            string empfKontoNr;
            // Spaces are stripped before validation, so a formatted value such as "100 200 30"
            // still passes the 8-character check.
            empfBLZ = StringFunctions.Replace(rsBankData["BankNumber"].sValue, " ", "", true);
            empfKontoNr = StringFunctions.Replace(rsBankData["BankAccountNumber"].sValue, " ", "", true);
            
            sEmpfBankName = rsBankData["BankAccountOwner"].sValue;
			// Falls back to the supplier address Name1, found through the open item, when the bank
			// row has no account owner.
			if (sEmpfBankName.bIsNullOrEmpty())
				sEmpfBankName = DataMethods.gsGetDBValue(oClientInfo, "a.Name1", 
																	  "tdAddresses a "
																	+ "INNER JOIN tdSuppliers s "
																	+ "  ON a.AddressID=s.AddressID "
																	+ "INNER JOIN tdOpenItemsCredMain o "
																	+ "  ON o.SupplierID=s.SupplierID",
																  "o.OpenItemID=" + rsPymt["OpenItemID"].lValue, 
																  "", 
																  Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			
            // The name is converted before the emptiness check, so a name made only of characters
            // that the conversion drops also ends up empty and aborts the file.
            sEmpfBankName = msConvertName(oClientInfo, sEmpfBankName);
            if (sEmpfBankName.bIsNullOrEmpty()) {		// darf nicht leer sein!
	            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"DTAUS: Fehler beim Ermitteln des Empfängernamens.") +
		         	" " + strSupNr );
		         oPara.set_Prop("Error", true);
		         bCancel = true;
		         return;
	         }
	         
	         
	         // Prüfung der Bankdaten des Empfängers (Bankleitzahl und Kontonummer), diese Felder sind Pflichtfelder!
            if (StringFunctions.Len(empfBLZ) != 8 || !DataTypeFunctions.IsNumeric(empfBLZ))
            {	
	            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"DTAUS: Die Bankleitzahl des Empfängers ist nicht korrekt angegeben.") 
		         + " "  + sEmpfBankName + " " + strSupNr);
		         oPara.set_Prop("Error", true);
		         bCancel = true;
		         return;
	         }
            if (StringFunctions.Len(empfKontoNr) < 1 || !DataTypeFunctions.IsNumeric(empfKontoNr))
            {
	            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"DTAUS: Die Kontonummer des Empfängers ist nicht korrekt angegeben.")
		            + " " + sEmpfBankName + " " + strSupNr);
		         oPara.set_Prop("Error", true);
		         bCancel = true;
		         return;
            }
            // Padded to 10 digits like the submitter account, e.g. "98765" becomes "0000098765";
            // this padded value is both written and summed.
            empfKontoNr = StringFunctions.Right("0000000000" + empfKontoNr, 10);

            #region "Verwendungszweckname generieren"
            // In diese Variable kommt der VerwendungsZweck - kann ersetzt werden
            string strPurpose;
            // The purpose text is taken from the position's PaymentDesc, else from the division's
            // PaymentDesc base data, else it is "$1". Every "$1" is then replaced by the open item
            // number, e.g. "Rechnung $1" with open item 4711 becomes "Rechnung 4711".
            strPurpose = rsPymt["PaymentDesc"].sValue;
            // falls kein PymtDesc angegeben ist, wird die Vorgabe aus den Basisdaten verwendet, sonst $1
            if (strPurpose.bIsNullOrEmpty())
					strPurpose = DataMethods.gsGetDBValue(oClientInfo, "BaseDataValue", 
																		   "tdDebitAdviceBaseData", 
																			"BaseDataName='PaymentDesc' AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr, 
																		   "", 
																		   Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (strPurpose.bIsNullOrEmpty())
            	strPurpose = "$1";

            strPurpose = StringFunctions.Replace(strPurpose, "$1", DataMethods.gsGetDBValue(oClientInfo, "OpenItemNr", "tdOpenItemsCredMain", "OpenItemID=" + rsPymt["OpenItemID"].lValue, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData), true);
            // Only EUR positions are accepted, because amounts are written as cents together with
            // the EUR flag; any other currency aborts the file.
            if (rsPymt["CurrUnit"].sValue != "EUR")
            {
	            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"DTAUS: Es können nur Euro-Beträge übergeben werden.") 
		         	+ " " + strSupNr);
		         oPara.set_Prop("Error", true);
		         bCancel = true;
		         return;
            }
            #endregion
            #region "eigentlicher C-Satz"
            // The amount is held in cents, e.g. 12.34 becomes 1234, which is written further down
            // as "00000001234".
            int lPaymentAmount =DataTypeFunctions.glCInt(rsPymt["PaymentAmount"].cValue * 100);
            // Umlaute entfernen
            if (mbReplaceDesc(oClientInfo))
				strPurpose = msConvertName(oClientInfo,strPurpose);
            // Padding with 82 spaces makes the three 27-character slices below full length, even
            // for short or empty text.
            strPurpose = strPurpose + new string(Convert.ToChar(" "), 82);

            string sZweck1;
            string sZweck2;
            string sZweck3;
            // Mid is 1-based, so characters 1–27, 28–54 and 55–81 form the three purpose slices
            // and anything beyond 81 is dropped. For example, a 30-character text gives a full
            // first slice, 3 characters plus 24 spaces in the second and only spaces in the third.
            sZweck1 = StringFunctions.Mid(strPurpose, 1, 27);
            sZweck2 = StringFunctions.Mid(strPurpose, 28, 27);
            sZweck3 = StringFunctions.Mid(strPurpose, 55, 27);

            // Satzarten:
				//   0128	Variable Datensatzlänge
				//   0245	Variable Datensatzlänge

            // Einzelner C-Satz für Überweisung
            bms.Write("0245", false);						// '1 Datensatzlänge ----- '4 0128 - 245
            bms.Write("C", false);							// '1 Feldart --------- 'A 1 5 - 5
            for (lLp = 1; lLp <= 8; lLp++)
            {
	            // 8 Zeichen sind immer 0 ohne Aussagekraft
	            bms.Write("0", false);
            }
            // The recipient bank and account come first; the submitter bank and account are
            // repeated further down in every C record.
            bms.Write(empfBLZ, false);						// 'N 8 6 - 13
            bms.Write(empfKontoNr, false);					// 'N 10 14 - 23
            for (lLp = 1; lLp <= 13; lLp++)
            {
	            // 13 Zeichen sind immer 0 ohne Aussagekraft
	            bms.Write("0", false);
            }
            bms.Write("51", false);							// 35 - 38
            bms.Write("000", false);						// 39 - 41
            bms.Write(" ", false);							// 'Kenner für weitere auflebende Banken im Zahlungsverkehr
            for (lLp = 1; lLp <= 11; lLp++)
            {
	            // 11 Zeichen sind immer 0 ohne Aussagekraft
	            bms.Write("0", false);
            }
            bms.Write(sAbsBLZ, false);						//'Bankleitzahl des Einreichers' 'N 8
            bms.Write(sAbsKtonr, false);					//'Konto des Einreichers'  'N 10
            // The cent amount is left-padded with zeros to 11 digits.
            bms.Write(StringFunctions.Right("00000000000" + DataTypeFunctions.glCInt(lPaymentAmount), 11), false); // 'Betrag in Cent' 'N 11
            for (lLp = 1; lLp <= 3; lLp++)
            {
	            // 3 Leerstellen in Reserve
	            bms.Write(" ", false);
            }
            // The recipient name is padded or cut to exactly 27 characters.
            bms.Write(StringFunctions.Left(sEmpfBankName + new string(Convert.ToChar(" "), 27), 27), false); // 'Name des Zahlungsempfängers'
            for (lLp = 1; lLp <= 8; lLp++)
            {
	            // 8 Leerstellen
	            bms.Write(" ", false);
            }
            bms.Write(sAbsSectionName, false);				// 'Name des Auftraggebers'
            bms.Write(sZweck1, false);						// ' Überweisungszweck 1
            bms.Write("1", false);							// ' Währungskennzeichen EUR
            for (lLp = 1; lLp <= 2; lLp++)
            {
	            // 2 Leerstellen
	            bms.Write(" ", false);
            }
            // Two extension parts are always declared. Each is tagged "02" and followed by a
            // 27-character purpose slice, even when the second and third slices are blank.
            bms.Write("02", false);							// ' Anzahl Erweiterungsteile 'N 2
            bms.Write("02", false);							// ' Kennzeichen Verwendungszweck 'N 2
            bms.Write(sZweck2, false);						// ' Überweisungszweck 2
            bms.Write("02", false);							// ' Kennzeichen Verwendungszweck 'N 2
            bms.Write(sZweck3, false);						// ' Überweisungszweck 3
            for (lLp = 1; lLp <= 11; lLp++)
            {
	            // ' 11 Ersatzstellen
	            bms.Write(" ", false);
            }
            #endregion
            // ----------Ab hier für den nächsten C-Satz oder E-Satz notwendige Werte speichern--------------
            lNumCOrders = lNumCOrders + 1;
            // lSumCount adds up cents, while the two checksums add the bank codes and the padded
            // account numbers as numbers. For example, recipients 10020030 and 20030040 give a
            // bank checksum of 30050070.
            lSumCount = lSumCount + lPaymentAmount;
            lBankCount = lBankCount + Convert.ToInt64(empfBLZ);
            lKtoCount = lKtoCount + Convert.ToInt64(empfKontoNr);
            rsPymt.MoveNext();
         }
         #endregion
         #region "Endsatz für gesammelte Überweisung"
         // The E record widths add up to 128: 4+1+5+7+13+17+17+13+51.
         bms.Write("0128", false);							// ' Datensatzlänge
         bms.Write("E", false);								// ' Feldart
         for (lLp = 1; lLp <= 5; lLp++)
         {
            // ' 5 Leerzeichen sind immer ohne Aussagekraft
            bms.Write(" ", false);
         }
         // The count is zero-padded to 7 digits, the two checksums to 17 and the cent sum to 13;
         // Right keeps only the last digits if a value is longer.
         bms.Write(StringFunctions.Right("0000000" + lNumCOrders.ToString(), 7), false); //	' Anzahl Zahlsätze
         for (lLp = 1; lLp <= 13; lLp++)
         {
            // ' 13 Nullen sind immer ohne Aussagekraft
            bms.Write("0", false);
         }
         bms.Write(StringFunctions.Right("00000000000000000" + lKtoCount.ToString(), 17), false);  // ' Hash Kontonummern Empfänger
         bms.Write(StringFunctions.Right("00000000000000000" + lBankCount.ToString(), 17), false);  // ' Hash BLZ Empfänger
         bms.Write(StringFunctions.Right("0000000000000" + lSumCount.ToString(), 13), false);       //' Summe in Cent
         for (lLp = 1; lLp <= 24 + 1 + 26; lLp++)
         {
            // ' 51 Leerzeichen sind immer ohne Aussagekraft
            bms.Write(" ", false);
         }
         #endregion
         #region "Datenbank-Updates"

            // All database writes happen here, after every record has been built. The batch is
            // marked OutputType 1 with the chosen bank account, and the stream bytes go into
            // OutputContent.
            string sCondition = "BatchID=" + BatchID.ToString();
            DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatches", "OutputType=1, BankAccountID =" + oPara.get_lProp("BankAccountID", 0), sCondition);
            DataMethods2.gbUpdateBinary(oClientInfo, "tdPaymentBatches", "OutputContent", bms.ToArray(), sCondition);
            // The file name is the batch number without spaces, cut to 8 characters plus ".txt".
            // For example, "AB 12345" becomes "AB12345.txt", and an empty batch number gives
            // "DTAUS.txt".
            sBatchNumberSender = StringFunctions.Replace(sBatchNumberSender, " ", "", true);
            if (sBatchNumberSender.bIsNullOrEmpty())
					sBatchNumberSender = "DTAUS";

            sBatchNumberSender = StringFunctions.Left(sBatchNumberSender, 8) + ".txt";
            
            DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatches", "OutputFileName=" + DataTools.gsStr2Sql(sBatchNumberSender), sCondition);

            // This XML summary is read back by DTAUSReport for the cover sheet. SumEUR holds
            // cents, and BookingDate carries dToday, the same creation date as the A record.
            FastString fsS = new FastString();
            fsS.bAppend("<OutputReportData>" + StringFunctions.vbCrLf());
            fsS.bAppend("<BatchNumber>");
            // BatchNumber is read again from the database, because sBatchNumberSender has already
            // been padded and trimmed above.
            fsS.bAppend(DataMethods.gsGetDBValue(oClientInfo, "BatchNumber",  "tdPaymentBatches", sCondition,"", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData));
            fsS.bAppend("</BatchNumber>" + StringFunctions.vbCrLf());// 'Name der Diskette:
            fsS.bAppend("<BookingDate>"			+ dToday.ToString("ddMMyy") + "</BookingDate>" + StringFunctions.vbCrLf()); //'Erstellungsdatum:
            fsS.bAppend("<Count>");
            fsS.bAppend(lNumCOrders);
            fsS.bAppend("</Count>" + StringFunctions.vbCrLf()); //'Anzahl C-Sätze
            fsS.bAppend("<SumEUR>");
            fsS.bAppend(lSumCount.ToString());
            fsS.bAppend("</SumEUR>" + StringFunctions.vbCrLf()); //'Summe in Cent
            fsS.bAppend("<ChecksumKto>");
            fsS.bAppend(lKtoCount.ToString());
            fsS.bAppend("</ChecksumKto>" + StringFunctions.vbCrLf()); //'Kontrollsumme Kontonummern:
            fsS.bAppend("<ChecksumBLZ>");
            fsS.bAppend(lBankCount.ToString());
            fsS.bAppend("</ChecksumBLZ>" + StringFunctions.vbCrLf()); //'Kontrollsumme Bankleitzahlen
            fsS.bAppend("<BLZ>");
            fsS.bAppend(sAbsBLZ);
            fsS.bAppend("</BLZ>" + StringFunctions.vbCrLf()); //'Einreicher BLZ
            fsS.bAppend("<Kto>");
            fsS.bAppend(sAbsKtonr);
            fsS.bAppend("</Kto>" + StringFunctions.vbCrLf());
            fsS.bAppend("</OutputReportData>" + StringFunctions.vbCrLf());
            // und nun den Reportblatt-Report übergeben
            DataMethods2.gbUpdateMemo(oClientInfo, "tdPaymentBatches", "OutputReportData", fsS.sString, sCondition);
            #endregion
        }

        // from: ISysEvents   
        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
      {
      }
      #endregion
      #region Hilfsroutinen
      // Umwandlung von Umlauten im Verwendungszweck ist per Parameter abschaltbar.
      private bool mbReplaceDesc(ClientInfo oClientInfo)
		{
         // Reads the per-division DTAUS_Replace_DescText property, with false passed as the
         // default.
         return GeneralProperties.gbGetGeneralProperty(oClientInfo, "DTAUS_Replace_DescText", false, oClientInfo.oClientProperties.lDivisionNr, PublicEnums.wfConvLevel.DivisionConvLevel);
      }

      /// <summary>
      /// Normalises a name for the fixed-width records. It upper-cases the name and then turns
      /// "&amp;AMP;" into "&amp;", so an original "&amp;amp;" matches too. Semicolons, double and
      /// single quotes and character code 96 become spaces.
      /// </summary>
      private string msConvertName(ClientInfo oClientInfo, string sName)
      {
         sName = StringFunctions.UCase(sName);
         sName = StringFunctions.Replace(sName, "&AMP;", "&", false);
         sName = StringFunctions.Replace(sName, ";", " ", false);
         sName = StringFunctions.Replace(sName, "\"", " ", false);
         sName = StringFunctions.Replace(sName, "'", " ", false);
         sName = StringFunctions.Replace(sName, StringFunctions.Chr(96).ToString(), " ", false);
         int lConvertType;
         // For DTAUS_Replace_Chars, -1 spells the listed upper-case umlauts and ß out (Ö becomes
         // OE), 2 maps each to a single replacement character, and 0 leaves the text as the steps
         // above produced it.
         lConvertType = GeneralProperties.glGetGeneralProperty(oClientInfo, "DTAUS_Replace_Chars", null, oClientInfo.oClientProperties.lDivisionNr, PublicEnums.wfConvLevel.DivisionConvLevel);
         if (lConvertType == -1)	// Konvertieren mit Basic-Charset
         {
            sName = StringFunctions.Replace(sName, "Ö", "OE", true);
            sName = StringFunctions.Replace(sName, "Ä", "AE", true);
            sName = StringFunctions.Replace(sName, "Ü", "UE", true);
            sName = StringFunctions.Replace(sName, "ß", "SS", true);
         }
         else if (lConvertType == 2)// Konvertieren mit Third-Party Charset
         {
            sName = StringFunctions.Replace(sName, "Ö", StringFunctions.Chr(0x5c), true);
            sName = StringFunctions.Replace(sName, "Ü", StringFunctions.Chr(0x5d), true);
            sName = StringFunctions.Replace(sName, "Ä", StringFunctions.Chr(0x5b), true);
            sName = StringFunctions.Replace(sName, "ß", StringFunctions.Chr(0x7e), true);
         }
         // For every value except 0, characters whose Asc code is 129 or higher are dropped. Any
         // value other than -1 and 2 therefore only strips, and an umlaut left unconverted
         // disappears if its code is in that range.
         if (lConvertType != 0)
         {
            // Zeichen ab Code 129 werden entfernt
            char[] cCharacters = sName.ToCharArray();
            char cCharacter;
            FastString fsNew = new FastString();
            for (int lLp = 0; lLp <= cCharacters.Length - 1; lLp++)
            {
               cCharacter = cCharacters[lLp];
               if (StringFunctions.Asc(cCharacter) < 129)
               {
                  fsNew.bAppend(cCharacter);
               }
            }
            sName = fsNew.sString;
         }
         return sName;
      }
      #endregion
   }
}
