/*
 * Turns a debt payment batch into a SEPA file when the OnBefore event arrives with OutputType 2.
 * The sender account is checked first. Each batch position, joined to its open item and customer,
 * is then validated and handed to SEPAPayments, either singly or merged with neighbouring
 * positions into summary positions. The generated content, an output file name and a small XML
 * summary are written back to the batch row, where the debt cover-sheet report reads them. Every
 * failure follows one pattern: translated message into oClientInfo.oErrors, Error set on the
 * parameter object, bCancel set, immediate return.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using myf = dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Accounting.PaymentSEPA
{
    /// <summary>
    /// Event handler class; only OnBefore does work, while OnAfter and OnInfo have empty bodies.
    /// </summary>
    public class SEPADebtPayment : ISysEvents2
    {
        #region ISysEvents2-Members
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
            return;
        }

        /// <summary>
        /// Expects oParam to be a DynamicObject carrying OutputType, Konfipay, BankAccountID,
        /// BatchID, BookingDate and CombineOpenItems. A null oParam passes the cast and is reported
        /// as a parameter error; any OutputType other than 2 returns without touching the batch.
        /// </summary>
        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            DynamicObject o = (DynamicObject)oParam;
            if (o == null)
            {
                oClientInfo.oErrors.bAdd(myf.Dictionary.gsTranslate(oClientInfo, "SEPA: Fehler bei der Parameterübergabe."));
                bCancel = true;
                return;
            }

            if (o.get_lProp("OutputType", 0) != 2)  // Keine SEPA-Erstellung
                return;

            // Requests version 5 when the Konfipay flag is set, otherwise 0; the version is then
            // read back from the SEPAPayments object, and every BIC decision below compares
            // against that value, not the requested one.
            int SEPAVersion = 0;
            bool bMasterAccountPayment = o.get_bProp("Konfipay", false);
            if (bMasterAccountPayment)
            {
                SEPAVersion = 5;
            }

            SEPAPayments oSEPA = new SEPAPayments(oClientInfo, SEPAVersion);
            SEPAVersion = oSEPA.SEPAVersion;    //Revisionsversion ermitteln

            int lBatchID = o.get_lProp("BatchID", 0);
            // Sender IBAN, BIC and XSD are each read from tdBankAccounts by the BankAccountID of
            // the parameter object, with an empty string as default.
            string sSenderIBAN = DataMethods.gsGetDBValue(oClientInfo, "IBAN", "tdBankAccounts", "BankAccountID=" + o.get_lProp("BankAccountID", 0), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            #region Senderdaten Prüfen
            // An invalid sender IBAN cancels before the BIC is looked at.
            if (!SEPATools.gbCheckIBAN(sSenderIBAN))
            {
                oClientInfo.oErrors.bAdd(myf.Dictionary.gsTranslate(oClientInfo, "SEPA: Die IBAN der Hausbank ist nicht korrekt angegeben (Prüfziffern)."));
                o.set_Prop("Error", true);
                bCancel = true;
                return;
            }

            //BIC der Hausbank ggf. prüfen. Wenn der BIC-Check ausgeschaltet ist und das SEPA-Recht >= V3.x ist, dann wird der BIC nicht geprüft und nicht ausgegeben.
            int glCheckMode = myf.GeneralProperties.glGetGeneralProperty(oClientInfo, "SEPA.CheckBIC", 0, oClientInfo.oClientProperties.lDivisionNr);
            string sSenderBIC;
            if (SEPAVersion >= 3 && glCheckMode == 1)
            {
                sSenderBIC = String.Empty;
            }
            else
            {
                sSenderBIC = DataMethods.gsGetDBValue(oClientInfo, "BIC", "tdBankAccounts", "BankAccountID=" + o.get_lProp("BankAccountID", 0), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (!SEPATools.gbCheckBIC(sSenderBIC))
                {
                    if (glCheckMode == -1)
                    {
                        oClientInfo.oErrors.bAdd(myf.Dictionary.gsTranslate(oClientInfo, "SEPA: Der BIC der Hausbank ist nicht korrekt angegeben."));
                        o.set_Prop("Error", true);
                        bCancel = true;
                        return;
                    }
                    else
                    {
                        if (SEPAVersion >= 3)
                        {
                            //BIC soll unter V >= 3 nicht ausgewiesen werden
                            sSenderBIC = String.Empty;
                        }
                    }
                }
            }
            #endregion

            string sXSD = DataMethods.gsGetDBValue(oClientInfo, "BankXSD", "tdBankAccounts", "BankAccountID=" + o.get_lProp("BankAccountID", 0), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // The booking date is only validated here; the summary written at the end records the
            // current date as BookingDate.
            DateTime dtBookingDate = o.get_dtProp("BookingDate", new DateTime(0));
            if (!DataTypeFunctions.gbDate(dtBookingDate))
            {
                oClientInfo.oErrors.bAdd(myf.Dictionary.gsTranslate(oClientInfo, "SEPA: Ungültiges Buchungsdatum angegeben."));
                o.set_Prop("Error", true);
                bCancel = true;
                return;
            }
            string sWhere = "BatchID=" + lBatchID;
            // The batch number is later turned into the output file name.
            string sBatchNumber = DataMethods.gsGetDBValue(oClientInfo, "BatchNumber", "tdPaymentDebtBatches", sWhere, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Sender der Transaktion setzen
            string sSenderName = SEPATools.getSenderName(oClientInfo, o.get_lProp("BankAccountID", 0));
            // isValid is checked after every change to oSEPA; a failure after setting the sender
            // stops before any position is read.
            oSEPA.setPaymentSender(sSenderName, sSenderIBAN, sSenderBIC);
            if (!oSEPA.isValid())
            {
                oClientInfo.oErrors.bAdd(myf.Dictionary.gsTranslate(oClientInfo, "SEPA: Die Absenderdaten sind ungültig."));
                o.set_Prop("Error", true);
                bCancel = true;
                return;
            }
            // A bank-specific XSD stored on the account is passed as the SEPA header; when it is
            // empty, setSEPAHeader is not called.
            if (sXSD.bIsNotNullOrEmpty())
                oSEPA.setSEPAHeader(sXSD);

            // Sammelposition zurücksetzen
            Recordset rs, rsBank;
            string sOpenItemNr, sPaymentDesc, sCustomerBIC, sCustomerName, sCustomerIBAN, sCustomerNumber;
            // Sixteen description slots are passed to addPayment, but only slot 0 is ever filled;
            // the rest stay empty strings.
            string[] arPaymentDesc = new string[16];
            for (int i = 0; i <= 15; i++)
                arPaymentDesc[i] = "";

            DateTime dtDueDate = DataMethods.gdtGetDBValue(oClientInfo, "DueDate", "tdPaymentDebtBatches", sWhere, new DateTime(0), dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Clears SumPosID on every position of the batch before combining, so links from an
            // earlier run do not remain; the loop sets SumPosID again only on positions merged
            // into a summary.
            DataMethods2.glDBUpdate(oClientInfo, "tdPaymentDebtBatchPos", "SumPosID=NULL", sWhere);

            string sFields = "p.CustomerBankID,p.CurrUnit";
            string sTables = "tdPaymentDebtBatchPos p INNER JOIN tdOpenItemsDebtMain m ON p.OpenItemID=m.OpenItemID INNER JOIN tdCustomers s ON m.CustomerID=s.CustomerID";
            string sFields2 = "p.PosID,p.OpenItemID,p.CustomerBankID,p.PaymentDesc,p.CurrUnit,p.PaymentAmount,s.CustomerNumber,m.OpenItemNr";
            // Reads one row per batch position with its customer number and open item number;
            // CustomerBankID and CurrUnit are passed as an extra argument. Merging only compares
            // each row with the current summary, so only consecutive rows with equal bank and
            // currency are combined.
            rs = DataMethods.grsGetDBRecordset(oClientInfo, sFields2, sTables, sWhere, "", sFields, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            DynamicObject oDynSumPos = null;
            int lCombineOpenItems = o.get_lProp("CombineOpenItems", 0);
            // Combining needs a nonzero CombineOpenItems and at least two rows; a single row
            // always takes the plain path. The description length limit is looked up only when
            // combining.
            bool bCombined = lCombineOpenItems != 0 && rs.RecordCount > 1;
            int lPaymentDescLength = 0;
            if (bCombined)
            {
                oDynSumPos = new DynamicObject();
                lPaymentDescLength = SEPATools.getPaymentDescLength(oClientInfo);
            }
            while (!rs.EOF)
            {
                // Only EUR rows are accepted; the customer number is appended to every row-level
                // message so the user can find the failing position.
                sCustomerNumber = rs["CustomerNumber"].sValue;
                // Buchungswährung prüfen. Fremdwährungen sind nicht erlaubt
                if (rs["CurrUnit"].sValue != "EUR")
                {
                    oClientInfo.oErrors.bAdd(myf.Dictionary.gsTranslate(oClientInfo, "SEPA: Es können nur Euro-Beträge übergeben werden.") + " " + sCustomerNumber);
                    o.set_Prop("Error", true);
                    bCancel = true;
                    return;
                }

                // Looks up the customer bank by the position's CustomerBankID; an empty result
                // means no bank and cancels the run.
                rsBank = grsGetCustomerBank(oClientInfo, rs["CustomerBankID"].lValue);
                if (rsBank.EOF)
                {
                    oClientInfo.oErrors.bAdd(myf.Dictionary.gsTranslate(oClientInfo, "SEPA: Keine Kundenbank angegeben.") + " " + sCustomerNumber);
                    o.set_Prop("Error", true);
                    bCancel = true;
                    return;
                }

                sCustomerIBAN = rsBank["BankIBAN"].sValue;
                sCustomerName = rsBank["BankAccountOwner"].sValue;

                #region Empfängerdaten Prüfen
                string sErrorMsg = null;
                // Same BIC policy as for the sender, except that with mode -1 the message is
                // collected in sErrorMsg and reported together with the customer number.
                if (SEPAVersion >= 3 && glCheckMode == 1)
                {
                    //BIC des Empfängers nicht melden
                    sCustomerBIC = String.Empty;
                }
                else
                {
                    sCustomerBIC = rsBank["BankBIC"].sValue;
                    if (!SEPATools.gbCheckBIC(sCustomerBIC))
                    {
                        if (glCheckMode == -1)
                        {
                            sErrorMsg = myf.Dictionary.gsTranslate(oClientInfo, "SEPA: Der BIC des Empfängers ist nicht korrekt angegeben. " + sCustomerName);
                        }
                        else
                        {
                            if (SEPAVersion >= 3)
                            {
                                //BIC soll unter V >= 3 nicht ausgewiesen werden
                                sCustomerBIC = String.Empty;
                            }
                        }
                    }
                }
                // Name and IBAN are checked only when the BIC passed; this overload passes no
                // parameters, so gsCheckBankData does not check the BIC again.
                if (string.IsNullOrEmpty(sErrorMsg))
                {
                    sErrorMsg = SEPADebtPayment.gsCheckBankData(oClientInfo, sCustomerName, sCustomerIBAN);
                }
                if (!string.IsNullOrEmpty(sErrorMsg))
                {
                    oClientInfo.oErrors.bAdd(sErrorMsg + " " + sCustomerNumber);
                    o.set_Prop("Error", true);
                    bCancel = true;
                    return;
                }
                #endregion

                sOpenItemNr = rs["OpenItemNr"].sValue;
                sPaymentDesc = rs["PaymentDesc"].sValue;
                // An empty position description falls back to the open item number, so each
                // payment carries some remittance text.
                if (sPaymentDesc.bIsNullOrEmpty()) sPaymentDesc = sOpenItemNr;
                arPaymentDesc[0] = sPaymentDesc;
                decimal cPaymentAmount = rs["PaymentAmount"].cValue;

                // Combined mode keeps one pending summary in oDynSumPos. A matching row is merged
                // into it; a non-matching row first emits the pending summary and then starts a
                // new one from itself. The empty summary has CurrUnit "" and every row here is
                // EUR, so the first row always starts a block, and its PosID 0 keeps the empty
                // summary from being emitted.
                if (bCombined)
                {
                    // Zahlungspositionen zusammenfassen
                    if (mbCombine(oDynSumPos, lCombineOpenItems, rs["CustomerBankID"].lValue, rs["CurrUnit"].sValue, sPaymentDesc, lPaymentDescLength))
                    {
                        // Links the merged row to the summary's PosID; the row that started the
                        // summary keeps SumPosID NULL. Anything other than exactly one updated row
                        // cancels.
                        if (DataMethods2.glDBUpdate(oClientInfo, "tdPaymentDebtBatchPos", "SumPosID=" + oDynSumPos.get_lProp("PosID", 0), "PosID=" + rs["PosID"].lValue) == 1)
                        {
                            // Amounts add up, descriptions are joined with a bare comma to match
                            // the +1 in mbCombine's length check, and open item numbers are joined
                            // with comma and space. Example: R1 with 10 and R2 with 5 give
                            // PaymentDesc "R1,R2", amount 15, OpenItemNr "R1, R2".
                            oDynSumPos.set_Prop("PaymentAmount", oDynSumPos["PaymentAmount", 0] + cPaymentAmount);
                            oDynSumPos.set_Prop("PaymentDesc", oDynSumPos.get_sProp("PaymentDesc", "") + "," + sPaymentDesc);
                            oDynSumPos.set_Prop("OpenItemNr", oDynSumPos.get_sProp("OpenItemNr", "") + ", " + sOpenItemNr);
                        }
                        else
                        {
                            oClientInfo.oErrors.bAdd(myf.Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der Daten!"));
                            o.set_Prop("Error", true);
                            bCancel = true;
                            return;
                        }
                    }
                    else
                    {
                        // erst den vorherigen Block ausgeben
                        if (oDynSumPos.get_lProp("PosID", 0) != 0)
                        {
                            // Emits the pending summary with its joined description and total,
                            // using the bank data stored when the summary was started.
                            arPaymentDesc[0] = oDynSumPos.get_sProp("PaymentDesc", "");
                            cPaymentAmount = oDynSumPos["PaymentAmount", 0];
                            oSEPA.addPayment(oDynSumPos.get_sProp("BankAccountOwner", ""),
                                            oDynSumPos.get_sProp("BankIBAN", ""),
                                            oDynSumPos.get_sProp("BankBIC", ""),
                                            arPaymentDesc, -1 * cPaymentAmount, oDynSumPos.get_sProp("OpenItemNr", ""));
                        }
                        // dann neuer Anfang der summierten Posten
                        DynamicObjectTools.gbInit(oDynSumPos, rs);
                        // gbInit seeds the summary from the current row, and later code reads
                        // PosID, CustomerBankID, CurrUnit, PaymentAmount, OpenItemNr and
                        // CustomerNumber from it; the bank data and description are stored
                        // explicitly.
                        oDynSumPos.set_Prop("PaymentDesc", sPaymentDesc);
                        oDynSumPos.set_Prop("BankAccountOwner", sCustomerName);
                        oDynSumPos.set_Prop("BankIBAN", sCustomerIBAN);
                        oDynSumPos.set_Prop("BankBIC", sCustomerBIC);
                    }
                }
                else
                    oSEPA.addPayment(sCustomerName, sCustomerIBAN, sCustomerBIC, arPaymentDesc, -1 * cPaymentAmount, sOpenItemNr);

                // Amounts reach addPayment negated, both for single positions and for summaries.
                // Validation runs after every row, even when the row was only merged and nothing
                // new was added.
                if (!oSEPA.isValid())
                {
                    oClientInfo.oErrors.bAdd(myf.Dictionary.gsTranslate(oClientInfo, "SEPA: Die Zahlungsposition ist ungültig.") + " " + sCustomerNumber + "/" + DataTypeFunctions.gsCStr(-1 * cPaymentAmount) + "/" + sPaymentDesc + StringFunctions.vbCrLf() + myf.Dictionary.gsTranslate(oClientInfo, oSEPA.getErrorText()));
                    o.set_Prop("Error", true);
                    bCancel = true;
                    return;
                }

                rs.MoveNext();
            }
            // The last pending summary is never emitted inside the loop, so it is added here; with
            // at least two rows the loop has always started a summary by this point.
            if (bCombined)
            {
                // letzten Block ausgeben
                arPaymentDesc[0] = oDynSumPos.get_sProp("PaymentDesc", "");
                oSEPA.addPayment(oDynSumPos.get_sProp("BankAccountOwner", ""),
                                oDynSumPos.get_sProp("BankIBAN", ""),
                                oDynSumPos.get_sProp("BankBIC", ""),
                                arPaymentDesc, -1 * oDynSumPos["PaymentAmount", 0], oDynSumPos.get_sProp("OpenItemNr", ""));
                if (!oSEPA.isValid())
                {
                    oClientInfo.oErrors.bAdd(myf.Dictionary.gsTranslate(oClientInfo, "SEPA: Die Zahlungsposition ist ungültig.") + " " + oDynSumPos.get_sProp("CustomerNumber", "") + "/" + DataTypeFunctions.gsCStr(-1 * oDynSumPos["PaymentAmount", 0]) + "/" + arPaymentDesc[0] + StringFunctions.vbCrLf() + myf.Dictionary.gsTranslate(oClientInfo, oSEPA.getErrorText()));
                    o.set_Prop("Error", true);
                    bCancel = true;
                    return;
                }
            }

            // The send date is the batch's DueDate read before the loop, not a value from the
            // parameter object.
            oSEPA.setSendDate(dtDueDate);
            string sContent = oSEPA.getSEPAContent();
            // Content is stored only if oSEPA is still valid and produced text. The batch is then
            // marked OutputType 2 with the bank account used, and the content is written as
            // binary.
            if (oSEPA.isValid() && StringFunctions.Len(sContent) > 0)
            {
                // jetzt die neuen Inhalte abspeichern
                BinMemoryStream oStream = new BinMemoryStream();
                oStream.Write(sContent, false);
                DataMethods2.glDBUpdate(oClientInfo, "tdPaymentDebtBatches", "OutputType=2, BankAccountID =" + o.get_lProp("BankAccountID", 0), sWhere);
                DataMethods2.gbUpdateBinary(oClientInfo, "tdPaymentDebtBatches", "OutputContent", oStream.ToArray(), sWhere);
                // The file name strips all spaces from the batch number: "B 17" becomes
                // "SEPAB17.xml", and an empty number gives "SEPAPayment.xml". The same name goes
                // into the summary below.
                sBatchNumber = StringFunctions.Replace(sBatchNumber, " ", "", true);
                if (sBatchNumber.bIsNullOrEmpty())
                    sBatchNumber = "SEPAPayment.xml";
                else
                    sBatchNumber = "SEPA" + sBatchNumber + ".xml";
                DataMethods2.glDBUpdate(oClientInfo, "tdPaymentDebtBatches", "OutputFileName=" + sBatchNumber.gs2Sql(), sWhere);
            }
            else
            {
                oClientInfo.oErrors.bAdd(myf.Dictionary.gsTranslate(oClientInfo, "SEPA: Beim Erzeugen der SEPA-Daten ist ein Fehler aufgetreten!.") + StringFunctions.vbCrLf() + myf.Dictionary.gsTranslate(oClientInfo, oSEPA.getErrorText()));
                o.set_Prop("Error", true);
                bCancel = true;
                return;
            }

            // prepare impression report
            FastString sb = new FastString();
            // Builds the summary XML stored in OutputReportData, which the debt report parses
            // element by element for its cover sheet.
            sb.bAppend("<OutputReportData>" + StringFunctions.vbCrLf());
            sb.bAppend("<BatchNumber>");
            sb.bAppend(DataMethods.gsGetDBValue(oClientInfo, "BatchNumber", "tdPaymentDebtBatches", sWhere, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData));
            sb.bAppend("</BatchNumber>" + StringFunctions.vbCrLf());
            sb.bAppend("<BookingDate>");
            sb.bAppend(System.DateTime.Now.ToString("dd.MM.yyyy"));
            sb.bAppend("</BookingDate>" + StringFunctions.vbCrLf());
            // DueDate is read again from the batch; an invalid date falls back to today.
            DateTime dt = DataMethods.gdtGetDBValue(oClientInfo, "DueDate", "tdPaymentDebtBatches", sWhere, new DateTime(0), dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!DataTypeFunctions.gbDate(dt))
                dt = System.DateTime.Now;
            sb.bAppend("<DueDate>");
            sb.bAppend(dt.ToString("dd.MM.yyyy"));
            sb.bAppend("</DueDate>" + StringFunctions.vbCrLf());
            sb.bAppend("<Count>");
            sb.bAppend(oSEPA.getExchangeCount().ToString());
            sb.bAppend("</Count>" + StringFunctions.vbCrLf());
            sb.bAppend("<SumEUR>");
            // getSumAmounts is appended as returned; the report divides SumEUR by 100 when
            // displaying it.
            sb.bAppend(oSEPA.getSumAmounts());
            sb.bAppend("</SumEUR>" + StringFunctions.vbCrLf());
            sb.bAppend("<FileName>");
            sb.bAppend(sBatchNumber);
            sb.bAppend("</FileName>" + StringFunctions.vbCrLf());
            sb.bAppend("<MessageID>");
            sb.bAppend(oSEPA.getMessageID());
            sb.bAppend("</MessageID>" + StringFunctions.vbCrLf());
            sb.bAppend("<BIC>");
            sb.bAppend(sSenderBIC);
            sb.bAppend("</BIC>" + StringFunctions.vbCrLf());
            sb.bAppend("<IBAN>");
            sb.bAppend(sSenderIBAN);
            sb.bAppend("</IBAN>" + StringFunctions.vbCrLf());
            sb.bAppend("</OutputReportData>" + StringFunctions.vbCrLf());
            // Stored as memo text on the batch row; the report treats an empty value as nothing to
            // print.
            DataMethods2.gbUpdateMemo(oClientInfo, "tdPaymentDebtBatches", "OutputReportData", sb.sString, sWhere);
        }

        //Prüfen, ob die Menge der gegebenen dynamischen Objekte zusammengefasst werden kann (bankverbindung/Währung/Text)
        private bool mbCombine(DynamicObject oDynSumPos, int lCombineOpenItems, int lCustomerBankID, string sCurrUnit, string sDesc, int lPaymentDescLength)
        {
              // Merging requires the same customer bank and currency as the summary. Any nonzero
              // mode other than 1 merges without a length limit; mode 1 also requires the joined
              // description to fit. Example with lPaymentDescLength 140: a 135-character summary
              // plus a 4-character text needs 140 and merges, while a 5-character text needs 141
              // and starts a new block.
              if (oDynSumPos.get_lProp("CustomerBankID",0) == lCustomerBankID &&
                oDynSumPos.get_sProp("CurrUnit","") == sCurrUnit)
            {
                if (lCombineOpenItems == 1)
                {
                    if (oDynSumPos.get_sProp("PaymentDesc","").Length + sDesc.Length + 1 > lPaymentDescLength) 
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

        #region Funktionen
        /// <summary>
        /// Returns IBAN, BIC and account owner for a bank data ID, falling back to the address
        /// Name1 when no owner is stored; an unknown ID gives an empty recordset.
        /// </summary>
        public static Recordset grsGetCustomerBank(ClientInfo oClientInfo, int lCustomerBankID)
        {
            return DataMethods.grsGetDBRecordset(oClientInfo, "b.BankIBAN, b.BankBIC, COALESCE(b.BankAccountOwner, a.Name1) AS BankAccountOwner",
                                            "tdCustomers c INNER JOIN tdAddresses a ON c.AddressID = a.AddressID INNER JOIN tdBankData b ON b.CustomerID = c.CustomerID",
                                            "b.BankDataID=" + lCustomerBankID, "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
        }


        /// <summary>
        /// Recordset overloads: an empty recordset yields the missing-bank message, otherwise
        /// owner, IBAN and BIC are taken from the current row.
        /// </summary>
        public static string gsCheckBankData(ClientInfo oClientInfo, Recordset rsBank)
        {
            return gsCheckBankData(oClientInfo, rsBank, null);
        }

        public static string gsCheckBankData(ClientInfo oClientInfo, Recordset rsBank, DynamicObject oParams)
        {
            if (rsBank.EOF)
                return myf.Dictionary.gsTranslate(oClientInfo, "SEPA: Keine Kundenbank angegeben.");
            else
            {
                string sBankAccountOwner = rsBank["BankAccountOwner"].sValue;
                string sBankIBAN = rsBank["BankIBAN"].sValue;
                string sBankBIC = rsBank["BankBIC"].sValue;
                return gsCheckBankData(oClientInfo, sBankAccountOwner, sBankIBAN, sBankBIC, oParams);
            }
        }

        public static string gsCheckBankData(ClientInfo oClientInfo, string sNamePos, string sIBANPos)
        {
            return gsCheckBankData(oClientInfo, sNamePos, sIBANPos, String.Empty, null);
        }

        public static string gsCheckBankData(ClientInfo oClientInfo, string sNamePos, string sIBANPos, string sBICPos)
        {
            return gsCheckBankData(oClientInfo, sNamePos, sIBANPos, sBICPos, null);
        }

        /// <summary>
        /// Returns an empty string when the data is acceptable and a translated message otherwise,
        /// checking name, then IBAN, then BIC. The IBAN is only tested for being non-empty, not for
        /// check digits. The BIC is tested only when oParams has CheckBIC true, so overloads
        /// without parameters never check it.
        /// </summary>
        public static string gsCheckBankData(ClientInfo oClientInfo, string sNamePos, string sIBANPos, string sBICPos, DynamicObject oParams)
        {
            if (sNamePos.bIsNullOrEmpty())
                return myf.Dictionary.gsTranslate(oClientInfo, "SEPA: Fehler beim Ermitteln des Empfängernamens.");
            else if (StringFunctions.Len(sIBANPos) < 1)
                return myf.Dictionary.gsTranslate(oClientInfo, "SEPA: Die IBAN des Empfängers ist nicht korrekt angegeben. " + sNamePos);
            else
            {
                if (oParams != null)
                {
                    if (oParams.get_bProp("CheckBIC", false))
                    {
                        if (!SEPATools.gbCheckBIC(sBICPos))
                            return myf.Dictionary.gsTranslate(oClientInfo, "SEPA: Der BIC des Empfängers ist nicht korrekt angegeben. " + sNamePos);
                    }
                }
                return String.Empty;
            }
        }
        #endregion
    }
}
