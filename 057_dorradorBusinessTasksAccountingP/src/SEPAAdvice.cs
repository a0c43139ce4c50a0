/*
 * Builds a SEPA debit file for one debit-advice batch when the "before" event fires with
 * OutputType 2, and stores the result on the batch row. OnBefore checks the house bank account,
 * the CI number and the booking date. It then walks the batch positions, sorted by customer bank
 * and currency, and checks each customer bank through grsGetCustomerBank and gsCheckBankData. It
 * adds each position to a SEPAAdvices collector, or merges consecutive positions via mbCombine
 * into one advice. The generated XML, a file name and a small XML report are written back to
 * tdDebitAdviceBatches. Errors go to oClientInfo.oErrors, set the caller's "Error" property and
 * cancel the event unless IgnoreErrors is set.
 */
namespace dorrador.BusinessTasks.Accounting.PaymentSEPA
{
	using System;
	using dorrador.Sys.Data;
	using dorrador.Sys.Main;
	using dorrador.Sys.Tools;
	

	/// <summary>
	/// Klasse SEPAAdvice.
	/// </summary>
	public class SEPAAdvice: dorrador.Sys.Main.ISysEvents2
	{
		#region ... Implement dorrador.Sys.Main.ISysEvents2 ...

		/// <summary>
		/// Empty: the SEPA file is built entirely in OnBefore.
		/// </summary>
		public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
		{
		}

		/// <summary>
		/// Works only through side effects: database updates, entries in oClientInfo.oErrors, and
		/// the "Error" property on oParam. Setting bCancel and returning is the only failure signal
		/// to the caller. With IgnoreErrors most checks just flag "Error" and go on, but a bad
		/// house-bank BIC under a strict setting, a failed SumPosID update and failed content
		/// generation always cancel.
		/// </summary>
		public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
		{
			// A hard cast: a null parameter reaches the check below, while any other object type
			// throws here.
			var oDyn = (DynamicObject)oParam;

			if (oDyn == null) {
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "SEPA: Fehler bei der Parameterübergabe."));
				bCancel = true;
				return;
			}

			// nur bei SEPA-Ausgabe
			if (oDyn.get_lProp("OutputType",0) != 2) return;

			// 0 leaves the version choice to SEPAAdvices; the Konfipay flag requests version 5.
			int iVersion = 0;
			// Konfipay SEPA-Version
			if (oDyn.get_bProp("Konfipay", false))
			{
				iVersion = 5;
			}
			
            SEPAAdvices oAdvices = new SEPAAdvices(oClientInfo, iVersion);
            // Later BIC rules use the version the collector reports, not the one requested.
            iVersion = oAdvices.SEPAVersion;

		    int lBatchID = oDyn.get_lProp("BatchID", 0);
			bool bIgnoreErrors = oDyn.get_bProp("IgnoreErrors", false);
			int iSEPAAdviceType = oDyn.get_lProp("SEPAAdviceType", 0);

			// The house bank IBAN is looked up by BankAccountID; an ID of 0 or a missing row gives
			// the empty default, which then fails the check below.
			string sIBAN = DataMethods.gsGetDBValue(oClientInfo, "IBAN", "tdBankAccounts", "BankAccountID="+oDyn.get_lProp("BankAccountID", 0).ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			if(!SEPATools.gbCheckIBAN(sIBAN))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "SEPA: Die IBAN ist nicht korrekt angegeben (Prüfziffern)."));
				oDyn.set_Prop("Error", true);
				if (!bIgnoreErrors) {
					bCancel = true;
					return ;
				}
			}

			string sBIC;
			string sCI;
			string sKonfipayOBC;

			// BIC-Prüfung
			int lCheckBIC = GeneralProperties.glGetGeneralProperty(oClientInfo, "SEPA.CheckBIC", 0, oClientInfo.oClientProperties.lDivisionNr);
            // Both operands are bool, so this is a plain logical AND.
            if ((iVersion >= 3 )& (lCheckBIC == 1))
            {
                // BIC nicht zu prüfen und zu übergeben
                sBIC = string.Empty;
            }
            else
            {
                sBIC = DataMethods.gsGetDBValue(oClientInfo, "BIC", "tdBankAccounts", "BankAccountID=" + oDyn.get_lProp("BankAccountID", 0).ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (!SEPATools.gbCheckBIC(sBIC))
                {
                    // This branch cancels even when IgnoreErrors is set.
                    if (lCheckBIC == -1)
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "SEPA: Der BIC der Hausbank ist nicht korrekt angegeben."));
                        oDyn.set_Prop("Error", true);
                        bCancel = true;
                        return;
                    }
                    else
                    {
                        // ab Version 3 muss der BIC nicht angegeben werden
                        if (iVersion >= 3)
                        {
                            // Below version 3 an invalid BIC is kept and passed on unchanged.
                            sBIC = string.Empty;
                        }
                    }
                }
            }

			// CI-Nummer
			sCI = GeneralProperties.gsGetGeneralProperty(oClientInfo, "SEPA.CI", "", oClientInfo.oClientProperties.lDivisionNr);
			// Only emptiness is checked here; the CI format is not validated.
			if (StringFunctions.Len(sCI) < 1)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "SEPA: Die CI-Nummer ist nicht korrekt angegeben."));
				oDyn.set_Prop("Error", true);
				if (!bIgnoreErrors) {
					bCancel = true;
					return;
				}
			}

			
			// An optional per-account header value; an empty result skips setSEPAHeader below.
			string sBankXSD = DataMethods.gsGetDBValue(oClientInfo, "BankXSD2", "tdBankAccounts", "BankAccountID="+oDyn.get_lProp("BankAccountID", 0).ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			DateTime dtBookingDate = oDyn.get_dtProp("BookingDate", new DateTime(0));

			// Buchungsdatum prüfen
            if (!DataTypeFunctions.gbDate(dtBookingDate))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "SEPA: Ungültiges Buchungsdatum angegeben."));
                oDyn.set_Prop("Error", true);
                if (!bIgnoreErrors) {
                    bCancel = true;
                    return;
                }
            }

			// Batchnummer
			string sBatchFilter = "BatchID=" + lBatchID;
			// Read now and reused later as the base of the output file name.
			string sBatchNumber = DataMethods.gsGetDBValue(oClientInfo, "BatchNumber", "tdDebitAdviceBatches", sBatchFilter, "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			// The sender name comes from the bank account; the collector's isValid then covers the
			// sender data set here.
			sKonfipayOBC = SEPATools.getSenderName(oClientInfo, oDyn.get_lProp("BankAccountID", 0));
            oAdvices.setAdviceSender(sKonfipayOBC, sIBAN, sBIC, sCI);
            if (!oAdvices.isValid())
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "SEPA: Die Absenderdaten sind ungültig."));
                oDyn.set_Prop("Error", true);
                if (!bIgnoreErrors) {
                    bCancel = true;
                    return;
                }
            }
			// Kopfdaten für SEPA-DTA
            if (sBankXSD.bIsNotNullOrEmpty()) 
                oAdvices.setSEPAHeader(sBankXSD);

            // Sixteen description slots are passed to addAdvice, but only slot 0 is ever filled,
            // and the array is reused for every advice.
            string[] vDebitAdviceDescs = new string[16];
            for (int lIndex = 0; lIndex <= 15; lIndex++)
                vDebitAdviceDescs[lIndex] = "";

			// Setzen der SumPosID auf NULL, wenn bei einem erneuten Datenträger evtl. Kombinationen beim letzten Lauf verändert wurden
			DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatchPos", "SumPosID=NULL", sBatchFilter);
            // When set, each successfully added position with sequence type 1 is switched to type
            // 2 in tdBankData (see the loop end).
            bool bConvert = GeneralProperties.gbGetGeneralProperty(oClientInfo, "SEPA.Convert", false, oClientInfo.oClientProperties.lDivisionNr);;

			string sJoinExpr = @"tdDebitAdviceBatchPos p
INNER JOIN tdOpenItemsDebtMain m ON p.OpenItemID=m.OpenItemID
INNER JOIN tdCustomers s ON m.CustomerID=s.CustomerID";
			string sSelect = "p.PosID,p.OpenItemID,p.CustomerBankID,p.DebitAdviceDesc,p.CurrUnit,p.DebitAdviceAmount,s.CustomerNumber,m.OpenItemNr";
			// Sorting by customer bank and currency is what lets mbCombine merge positions: it
			// compares only with the group currently open, so matching rows must be adjacent.
			string sOrderBy = "p.CustomerBankID,p.CurrUnit";
			Recordset rsDebitAdviceBatchPos = DataMethods.grsGetDBRecordset(oClientInfo, sSelect, sJoinExpr, sBatchFilter, "", sOrderBy, PublicEnums.wfEnumDataSources.wfDataSourceData);

			// The division's default description, used by msGetPaymentDesc when a position has
			// none.
			string sPaymentBaseDesc = DataMethods.gsGetDBValue(oClientInfo, "BaseDataValue", "tdDebitAdviceBaseData", "BaseDataName='DebitAdviceDesc' AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr, "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			int lCombineOpenItems = oDyn.get_lProp("CombineOpenItems", 0);
			// Combining is skipped for a single position, because there is nothing to merge.
			bool bCombine = (lCombineOpenItems != 0 && rsDebitAdviceBatchPos.RecordCount > 1);
			DynamicObject oDynSumPos = null;
			int lPaymentDescLength = 0;

			if (bCombine) {
				oDynSumPos = new DynamicObject();
				// The maximum description length, used only by combine mode 1.
				lPaymentDescLength = SEPATools.getPaymentDescLength(oClientInfo);
			}

			// In combine mode each group is emitted only when a row with a different bank or
			// currency starts a new one, so the last group is still open after the loop.
			while (!rsDebitAdviceBatchPos.EOF) {
				string sCustomerNumber = rsDebitAdviceBatchPos["CustomerNumber"].sValue;
				string sCurrUnit = rsDebitAdviceBatchPos["CurrUnit"].sValue;
				// With IgnoreErrors a non-EUR row is still added to the file after the error is
				// logged.
				if (sCurrUnit != "EUR") {
					oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "SEPA: Es können nur Euro-Beträge übergeben werden.") + " " + sCustomerNumber);
					oDyn.set_Prop("Error", true);
					if (!bIgnoreErrors) {
						bCancel = true;
						return;
					}
				}
				int lCustomerBankID = rsDebitAdviceBatchPos["CustomerBankID"].lValue;
				decimal decAmount = rsDebitAdviceBatchPos["DebitAdviceAmount"].cValue;

				Recordset rsBank = grsGetCustomerBank(oClientInfo, rsDebitAdviceBatchPos);

				string sAccountIBAN = string.Empty;
				string sAccountBIC  = string.Empty;
				string sAccountOwner = string.Empty;
				string sSEPAMandat = string.Empty;
				DateTime dtSEPADate = DateTime.MinValue;
				int lSEPASequenceType = 0;
				string sCheckSepaError = string.Empty;

				// If no bank row exists and errors are ignored, the position continues with empty
				// bank fields and an empty error text, so it reaches addAdvice with blank IBAN and
				// owner.
				if (rsBank.EOF)
				{
					oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "SEPA: Keine Kundenbank angegeben.") + " " + sCustomerNumber);
					oDyn.set_Prop("Error", true);
					if (!bIgnoreErrors) {
						bCancel = true;
						return;
					}
				}
				else {
					sAccountIBAN  = rsBank["BankIBAN"].sValue;
					sAccountOwner = rsBank["BankAccountOwner"].sValue;
					sSEPAMandat = rsBank["SEPAMandat"].sValue;
					dtSEPADate = rsBank["SEPADate"].dtValue;
					lSEPASequenceType = rsBank["SEPASequenceType"].lValue; ;
	
                    // Same BIC policy as for the house bank, but a strict-mode failure only
                    // produces an error text here rather than cancelling at once.
                    if ((iVersion >= 3) & (lCheckBIC == 1))
                        // BIC nicht zu prüfen und zu übergeben
                        sAccountBIC = string.Empty;
                    else
                    {
                        sAccountBIC = rsBank["BankBIC"].sValue;
                        if (!SEPATools.gbCheckBIC(sAccountBIC))
                        {
                            if (lCheckBIC == -1)
                            {
                                sCheckSepaError = Dictionary.gsTranslate(oClientInfo, "SEPA: Der BIC des Empfängers ist nicht korrekt angegeben. " + sAccountOwner);
                            }
                            else
                            {
                                // ab Version 3 muss der BIC nicht angegeben werden
                                if (iVersion >= 3)
                                    sAccountBIC = string.Empty;
                            }
                        }
                    }
	
					// The detailed mandate checks run only when the BIC check found nothing, so
					// one error text per position is reported.
					if (string.IsNullOrEmpty(sCheckSepaError))
					   sCheckSepaError = gsCheckBankData(oClientInfo, lCustomerBankID, sAccountOwner, sAccountIBAN, sAccountBIC, sSEPAMandat, dtSEPADate, dtBookingDate);
				}
				
				if (!string.IsNullOrEmpty(sCheckSepaError))
				{
	                oClientInfo.oErrors.bAdd(sCheckSepaError + " " + sCustomerNumber);
					oDyn.set_Prop("Error", true);
					if (!bIgnoreErrors) {
						bCancel = true;
						return;
					}
				}

                string sOpenItemNr = rsDebitAdviceBatchPos["OpenItemNr"].sValue;
				string sPaymentDesc = msGetPaymentDesc(oClientInfo, rsDebitAdviceBatchPos["DebitAdviceDesc"].sValue, sOpenItemNr, sPaymentBaseDesc);
				// Slot 0 of the shared array is overwritten for every position; in combine mode it
				// is replaced again with the group text before an advice is emitted.
				vDebitAdviceDescs[0] = sPaymentDesc;

				if (bCombine) {
					// Example with rows for banks 7, 7, 9: row 1 opens a group, row 2 joins it
					// (its SumPosID points to row 1's PosID), row 3 emits the bank-7 group and
					// opens a new one, and the bank-9 group is emitted after the loop.
					if (mbCombine(oDynSumPos, lCombineOpenItems, lCustomerBankID, sCurrUnit, sPaymentDesc, lPaymentDescLength)) {

						// Exactly one updated row is required; anything else aborts the whole run,
						// even with IgnoreErrors.
						if (DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatchPos", "SumPosID=" + oDynSumPos.get_lProp("PosID", 0), "PosID=" + rsDebitAdviceBatchPos["PosID"].lValue) == 1) {
							oDynSumPos.set_Prop("DebitAdviceAmount", oDynSumPos["DebitAdviceAmount", 0] + decAmount);
							oDynSumPos.set_Prop("DebitAdviceDesc", oDynSumPos.get_sProp("DebitAdviceDesc", "") + ", " + sPaymentDesc);
							oDynSumPos.set_Prop("OpenItemNr", oDynSumPos.get_sProp("OpenItemNr", "") + ", " + sOpenItemNr);
						}
						else {
							oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der Daten!"));
							oDyn.set_Prop("Error", true);
							bCancel = true;
							return;
						}
					}
					else {
						// A PosID of 0 means no group is open yet, which is the case on the first
						// row, so nothing is emitted.
						if (oDynSumPos.get_lProp("PosID", 0) != 0) {
							vDebitAdviceDescs[0] = oDynSumPos.get_sProp("DebitAdviceDesc", "");
							decAmount = oDynSumPos["DebitAdviceAmount", 0.0M];
							oAdvices.addAdvice(
                                oDynSumPos.get_sProp("BankAccountOwner", ""),
                                oDynSumPos.get_sProp("BankIBAN", ""),
                                oDynSumPos.get_sProp("BankBIC", ""),
                                vDebitAdviceDescs, 
                                decAmount,
                                oDynSumPos.get_sProp("SEPAMandat", ""),
                                oDynSumPos.get_dtProp("SEPADate", DateTime.MinValue),
                                oDynSumPos.get_lProp("SEPASequenceType", 0),
                                oDynSumPos.get_sProp("OpenItemNr", "")
                               );
						}
						// Seeds the group from the current row's columns; the group's PosID, bank,
						// currency, amount, open item number and customer number are read back
						// from here later. Bank fields come from the lookup above rather than the
						// position row.
						DynamicObjectTools.gbInit(oDynSumPos, rsDebitAdviceBatchPos);
						oDynSumPos.set_Prop("DebitAdviceDesc", sPaymentDesc);
						oDynSumPos.set_Prop("BankAccountOwner", sAccountOwner);
						oDynSumPos.set_Prop("BankIBAN", sAccountIBAN);
						oDynSumPos.set_Prop("BankBIC", sAccountBIC);
						oDynSumPos.set_Prop("SEPAMandat", sSEPAMandat);
						oDynSumPos.set_Prop("SEPADate", dtSEPADate);
						oDynSumPos.set_Prop("SEPASequenceType", lSEPASequenceType);
					}
				}
				else
					oAdvices.addAdvice(sAccountOwner, sAccountIBAN, sAccountBIC, vDebitAdviceDescs, decAmount, sSEPAMandat, dtSEPADate, lSEPASequenceType, sOpenItemNr);

				// Prüfung einer Position im Datenträger
				if (!oAdvices.isValid())
				{
					// In combine mode a merged row adds no advice, so this validity check then
					// reflects the last advice emitted; decAmount in the message is the group
					// total when a group was just emitted.
					oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "SEPA: Die Lastschriftposition ist ungültig.") + " " + sCustomerNumber + "/" + decAmount + "/" + vDebitAdviceDescs[0] + " " + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, oAdvices.getErrorText()));
					oDyn.set_Prop("Error", true);
					if (!bIgnoreErrors) {
						bCancel = true;
						return;
					}
				}
                else    // alle OK
                {
                    // Runs per row, combined or not, and only on the valid path, so a rejected
                    // position keeps its first-collection sequence type.
                    if ((lSEPASequenceType == 1) && bConvert)
                        // Sequenztyp muss von ERST auf Folge gesetzt werden
                        DataMethods2.glDBUpdate(oClientInfo, "tdBankData", "SEPASequenceType = 2", "BankDataID = " + lCustomerBankID);
                }
				rsDebitAdviceBatchPos.MoveNext();
			}

			// Emits the group still open after the loop; bCombine already guarantees at least one
			// row seeded it.
			if (bCombine) {
				vDebitAdviceDescs[0] = oDynSumPos.get_sProp("DebitAdviceDesc", "");
				oAdvices.addAdvice(
                            oDynSumPos.get_sProp("BankAccountOwner", ""),
                            oDynSumPos.get_sProp("BankIBAN", ""),
                            oDynSumPos.get_sProp("BankBIC", ""),
							vDebitAdviceDescs, 
							oDynSumPos["DebitAdviceAmount", 0.0M],
                            oDynSumPos.get_sProp("SEPAMandat", ""),
                            oDynSumPos.get_dtProp("SEPADate", DateTime.MinValue),
                            oDynSumPos.get_lProp("SEPASequenceType", 0),
                            oDynSumPos.get_sProp("OpenItemNr", "")
                           );
				if (!oAdvices.isValid())
				{
					oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "SEPA: Die Lastschriftposition ist ungültig.") + " " + oDynSumPos.get_sProp("CustomerNumber", "") + "/" + oDynSumPos["DebitAdviceAmount", 0.0M] + "/" + vDebitAdviceDescs[0] + " " + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, oAdvices.getErrorText()));
					oDyn.set_Prop("Error", true);
					if (!bIgnoreErrors) {
						bCancel = true;
						return;
					}
				}
			}

            DateTime dtSettlementDate;
			// The batch due date becomes the send date; a missing batch gives the DateTime(0)
			// default.
			dtSettlementDate = DataMethods.gdtGetDBValue(oClientInfo, "DueDate", "tdDebitAdviceBatches", sBatchFilter, new DateTime(0), PublicEnums.wfEnumDataSources.wfDataSourceData);

            oAdvices.setSendDate(dtSettlementDate);
            oAdvices.setAdviceType(iSEPAAdviceType);

			string sSEPAContent = oAdvices.getSEPAContent();
			// With IgnoreErrors the content is stored even if invalid or empty; otherwise both
			// validity and non-empty content are required.
			if (bIgnoreErrors || (oAdvices.isValid() && StringFunctions.Len(sSEPAContent) > 0)) {
				BinMemoryStream oMemStream = new BinMemoryStream();
				oMemStream.Write(sSEPAContent, false);

				DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatches", @"OutputType=2, BankAccountID =" + oDyn.get_lProp("BankAccountID", 0).ToString(), sBatchFilter);
				DataMethods2.gbUpdateBinary(oClientInfo, "tdDebitAdviceBatches", "OutputContent", oMemStream.ToArray(), sBatchFilter);
				// Spaces are removed before building the name, so batch number "A 12" gives
				// "SEPAA12.xml", and an empty number gives "SEPAAdvice.xml".
				sBatchNumber = StringFunctions.Replace(sBatchNumber, " ", "", true);
				if (sBatchNumber.bIsNullOrEmpty()) sBatchNumber = "SEPAAdvice.xml";
				else sBatchNumber = "SEPA" + sBatchNumber + ".xml";
				DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatches", "OutputFileName=" + DataTools.gsStr2Sql(sBatchNumber), sBatchFilter);

				DynamicObject oObjArgs = new DynamicObject();
				oObjArgs.set_Prop("BatchID", lBatchID);
				oObjArgs.set_Prop("SEPAContent", sSEPAContent);
				oObjArgs.set_Prop("OutputFileName", sBatchNumber);
				oObjArgs.set_Prop("rsData", rsDebitAdviceBatchPos);
				// Lets other handlers act on the finished content; rsData is passed after the loop
				// has moved it to EOF.
				SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SEPAAdvice", "SEPAContent", "", oObjArgs);

			} else {
				// Reached only when errors are not ignored, and it cancels unconditionally.
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "SEPA: Beim Erzeugen der SEPA-Daten ist ein Fehler aufgetreten!.") + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, oAdvices.getErrorText()));
				oDyn.set_Prop("Error", true);
				bCancel = true;
				return;
			}

			// Builds a small XML summary by plain string concatenation and stores it in
			// OutputReportData after the file itself is saved.
			FastString oOutputReportData = new FastString();
			oOutputReportData.bAppend("<OutputReportData>" + StringFunctions.vbCrLf());
			oOutputReportData.bAppend("<BatchNumber>");
			// The batch number is read again from the database, with spaces kept, unlike the file
			// name below.
			oOutputReportData.bAppend(DataMethods.gsGetDBValue(oClientInfo, "BatchNumber", "tdDebitAdviceBatches", sBatchFilter, "", PublicEnums.wfEnumDataSources.wfDataSourceData));
			oOutputReportData.bAppend("</BatchNumber>" + StringFunctions.vbCrLf());
			oOutputReportData.bAppend("<BookingDate>");
			// Today's date is written here, not the BookingDate passed in.
			oOutputReportData.bAppend(DateTime.Now.ToString("dd.MM.yyyy"));
			oOutputReportData.bAppend("</BookingDate>" + StringFunctions.vbCrLf());
            DateTime dtDueDateValue = DataMethods.gdtGetDBValue(oClientInfo, "DueDate", "tdDebitAdviceBatches", sBatchFilter, new DateTime(0), PublicEnums.wfEnumDataSources.wfDataSourceData);
            // An invalid due date falls back to the current time, unlike the send date set above.
            if (!DataTypeFunctions.gbDate(dtDueDateValue))
                dtDueDateValue = DateTime.Now;
			oOutputReportData.bAppend("<DueDate>");
			oOutputReportData.bAppend(dtDueDateValue.ToString("dd.MM.yyyy"));
			oOutputReportData.bAppend("</DueDate>" + StringFunctions.vbCrLf());
			oOutputReportData.bAppend("<Count>");
			oOutputReportData.bAppend(oAdvices.getExchangeCount().ToString());
			oOutputReportData.bAppend("</Count>" + StringFunctions.vbCrLf());
			oOutputReportData.bAppend("<SumEUR>");
			oOutputReportData.bAppend(oAdvices.getSumAmounts());
			oOutputReportData.bAppend("</SumEUR>" + StringFunctions.vbCrLf());
			oOutputReportData.bAppend("<FileName>");
			oOutputReportData.bAppend(sBatchNumber);
			oOutputReportData.bAppend("</FileName>" + StringFunctions.vbCrLf());
			oOutputReportData.bAppend("<MessageID>");
			oOutputReportData.bAppend(oAdvices.getMessageID());
			oOutputReportData.bAppend("</MessageID>" + StringFunctions.vbCrLf());
            oOutputReportData.bAppend("<BIC>");
            // sBIC may be empty when BIC handling skipped or blanked it.
            oOutputReportData.bAppend(sBIC);
            oOutputReportData.bAppend("</BIC>" + StringFunctions.vbCrLf());
			oOutputReportData.bAppend("<IBAN>");
			oOutputReportData.bAppend(sIBAN);
			oOutputReportData.bAppend("</IBAN>" + StringFunctions.vbCrLf());
			oOutputReportData.bAppend("<CI>");
			oOutputReportData.bAppend(sCI);
			oOutputReportData.bAppend("</CI>" + StringFunctions.vbCrLf());
			oOutputReportData.bAppend("</OutputReportData>" + StringFunctions.vbCrLf());

			DataMethods2.gbUpdateMemo(oClientInfo, "tdDebitAdviceBatches", "OutputReportData", oOutputReportData.sString, sBatchFilter);
		}

		/// <summary>
		/// Returns true when the position may join the open group: same customer bank and currency,
		/// and in mode 1 the joined description must fit. Example: a group text of 30 characters, a
		/// new text of 10 and a limit of 40 gives 30 + 10 + 1 = 41 &gt; 40, so a new group starts.
		/// Any other non-zero mode merges without a length limit.
		/// </summary>
		private bool mbCombine(DynamicObject oDynSumPos, int lCombineOpenItems, int lCustomerBankID, string sCurrUnit, string sDesc, int lPaymentDescLength) {
			if (oDynSumPos.get_lProp("CustomerBankID", 0) == lCustomerBankID && oDynSumPos.get_sProp("CurrUnit", "") == sCurrUnit) {
				if (lCombineOpenItems == 1) {
					if (oDynSumPos.get_sProp("DebitAdviceDesc", "").Length + sDesc.Length + 1 > lPaymentDescLength)
						return false;
					else
						return true;
				}
				else
					return true;
			}
			else 
				return false;
		}

		public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
		{
		}

		#endregion

		/// <summary>
		/// Reads the bank row whose BankDataID is the position's CustomerBankID. The owner falls
		/// back to the address Name1, and SEPADate to ChangeDate and then CreationDate. When a row
		/// is found, a "GetBankData" before-event receives both recordsets so handlers can inspect
		/// them before the values are read.
		/// </summary>
		public static Recordset grsGetCustomerBank(ClientInfo oClientInfo, Recordset rsDebitAdviceBatchPos) {
            Recordset rsRet = DataMethods.grsGetDBRecordset(oClientInfo, "b.BankDataID,b.BankIBAN,b.BankBIC,COALESCE(b.BankAccountOwner, a.Name1) AS BankAccountOwner,b.SEPAMandat,COALESCE(b.SEPADate,b.ChangeDate,b.CreationDate) AS SEPADate,b.SEPASequenceType", @"tdCustomers c
INNER JOIN tdAddresses a ON c.AddressID = a.AddressID
INNER JOIN tdBankData b ON b.CustomerID = c.CustomerID", "b.BankDataID=" + rsDebitAdviceBatchPos["CustomerBankID"].lValue, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			if (!rsRet.EOF) {
				DynamicObject oArgs = new DynamicObject();
				oArgs.set_Prop("rsBank", rsRet);
				oArgs.set_Prop("rs", rsDebitAdviceBatchPos);
				SysEvents.gbRaiseBeforeEventObject(oClientInfo, "PaymentSEPAAdvice", "GetBankData", "", oArgs);
			}

			return rsRet;
		}

		/// <summary>
		/// Overloads: the recordset form maps an empty recordset to "no customer bank" and extracts
		/// the fields; the forms without oParams pass null, which skips the BIC check.
		/// </summary>
		public static string gsCheckBankData(ClientInfo oClientInfo, Recordset rsBank, DateTime dtBookingDate) {
			return gsCheckBankData(oClientInfo, rsBank, dtBookingDate, null);
		}
		public static string gsCheckBankData(ClientInfo oClientInfo, Recordset rsBank, DateTime dtBookingDate, DynamicObject oParams) {
			if (rsBank.EOF)
				return Dictionary.gsTranslate(oClientInfo, "SEPA: Keine Kundenbank angegeben.");

			int lID = rsBank["BankDataID"].lValue;

			string sName = rsBank["BankAccountOwner"].sValue;
			string sIBAN = rsBank["BankIBAN"].sValue;
			string sBIC  = rsBank["BankBIC"].sValue;
			string sSEPAMandat = rsBank["SEPAMandat"].sValue;
			DateTime dtSEPADate = rsBank["SEPADate"].dtValue;

			return gsCheckBankData(oClientInfo, lID, sName, sIBAN, sBIC, sSEPAMandat, dtSEPADate, dtBookingDate, oParams);
		}
		public static string gsCheckBankData(ClientInfo oClientInfo, int lBankDataID, string sNamePos, string sIBANPos, string sBICPos, string sSEPAMandat, DateTime dtSEPADate, DateTime dtBookingDate) {
			return gsCheckBankData(oClientInfo, lBankDataID, sNamePos, sIBANPos, sBICPos, sSEPAMandat, dtSEPADate, dtBookingDate, null);
		}
		/// <summary>
		/// Returns an empty string when valid, otherwise the first failing check's translated
		/// message, in this order: bank ID, owner, IBAN, optional BIC, mandate reference, mandate
		/// date set, mandate date before now, then the 36-month and one-day rules.
		/// </summary>
		public static string gsCheckBankData(ClientInfo oClientInfo, int lBankDataID, string sNamePos, string sIBANPos, string sBICPos, string sSEPAMandat, DateTime dtSEPADate, DateTime dtBookingDate, DynamicObject oParams) {
			if (lBankDataID == 0)
				return Dictionary.gsTranslate(oClientInfo, "SEPA: Keine Kundenbank gefunden.");
			if (sNamePos.bIsNullOrEmpty())
				return Dictionary.gsTranslate(oClientInfo, "SEPA: Fehler beim Ermitteln des Empfängernamens.");
			if (StringFunctions.Len(sIBANPos) < 1)
				return Dictionary.gsTranslate(oClientInfo, "SEPA: Die IBAN des Empfängers ist nicht korrekt angegeben. " + sNamePos);
			
            
			if (oParams != null) {
				if (oParams.get_bProp("CheckBIC", false)) {
					if (!SEPATools.gbCheckBIC(sBICPos))
						return Dictionary.gsTranslate(oClientInfo, "SEPA: Der BIC des Empfängers ist nicht korrekt angegeben. " + sNamePos);
				}
			}

            if (StringFunctions.Len(sSEPAMandat) < 1)
                return Dictionary.gsTranslate(oClientInfo, "SEPA: Das SEPA-Mandat des Empfängers ist nicht korrekt angegeben. ") + sNamePos;
            if (dtSEPADate == DateTime.MinValue)
                return Dictionary.gsTranslate(oClientInfo, "SEPA: Das SEPA-Datum des Empfängers ist nicht korrekt angegeben. ") + sNamePos;
            // A mandate date equal to or later than the current moment is rejected.
            if (dtSEPADate >= DateTime.Now)
                return Dictionary.gsTranslate(oClientInfo, "SEPA: Das SEPA-Datum des Empfängers ist größer als das aktuelle Datum. ") + sNamePos;

            string sError = string.Empty;
            if (!mbCheckSEPADate(oClientInfo, lBankDataID, dtSEPADate, dtBookingDate, ref sError))
            {
                sError = Dictionary.gsTranslate(oClientInfo, "SEPA: Das SEPA-Mandat ist ungültig. ") + sError +sNamePos;
                return sError;
            }
			return string.Empty;
		}

        /// <summary>
        /// Returns false with a reason in sError. A booking date of MinValue is treated as today.
        /// If the mandate date lies more than 36 months before the booking, the latest BookingDate
        /// of batches with BatchState -1 and OutputType 2 that used this bank must lie within 36
        /// months. Example: mandate 40 months old, last such batch 10 months ago: valid. With no
        /// such batch it is invalid.
        /// </summary>
        private static bool mbCheckSEPADate(ClientInfo oClientInfo, int lCustomerBankID, DateTime dtSEPADate, DateTime dtBookingDate, ref string sError)
        {
            if (dtBookingDate == DateTime.MinValue)
                dtBookingDate = DateTime.Today;
            if (DataTypeFunctions.DateDiff("m", dtSEPADate, dtBookingDate) > 36)
            {
                string sColumns = "max(b.BookingDate)";
                string sJoinExpr = @"tdDebitAdviceBatches b inner join tdDebitAdviceBatchPos bp on b.BatchID=bp.BatchID inner join tdBankData bd on bp.CustomerBankID=bd.BankDataID";
                string sFilter = "b.BatchState=-1 and b.OutputType=2 and bp.CustomerBankID=" + lCustomerBankID;
                DateTime dtUsageDate = DataMethods.gdtGetDBValue(oClientInfo, sColumns, sJoinExpr, sFilter, new DateTime(0), PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (dtUsageDate > DateTime.MinValue)
                {
                    if (DataTypeFunctions.DateDiff("m", dtUsageDate, dtBookingDate) > 36)
                    {
                        sError = Dictionary.gsTranslate(oClientInfo, "Eine Mandatsreferenz verliert Ihre Gültigkeit, wenn auf ihrer Basis für 36 Monate kein Einzug erfolgt ist. ");
                        return false;
                    }
                }
                else
                {
                    sError = Dictionary.gsTranslate(oClientInfo, "Eine Mandatsreferenz verliert Ihre Gültigkeit, wenn auf ihrer Basis für 36 Monate kein Einzug erfolgt ist. ");
                    return false;
                }
            }
            else if (DataTypeFunctions.DateDiff("d", dtSEPADate, dtBookingDate) < 1)
            {
                sError = Dictionary.gsTranslate(oClientInfo, "Das Erstellungsdatum muss mind. 1 Tag vor dem ersten Einzug liegen. ");
                return false;
            }
            return true;
        }

		/// <summary>
		/// Picks the position text, else the division default, else "$1", then replaces "$1" with
		/// the open item number: "Rechnung $1" with "4711" gives "Rechnung 4711", and with both
		/// texts empty the result is just "4711".
		/// </summary>
		private string msGetPaymentDesc(ClientInfo oClientInfo, string sDesc, string sOPNumber, string sDescBaseData) {
			if (sDesc.bIsNullOrEmpty()) 
				sDesc = sDescBaseData;

			if (sDesc.bIsNullOrEmpty())
				sDesc = "$1";

			sDesc = StringFunctions.Replace(sDesc, "$1", sOPNumber, true);
			return sDesc;
		}
    }
}
