/*
 * Builds a DTAUS debit file for one debit advice batch when OnBefore receives a DynamicObject
 * parameter whose OutputType is 1, and stores the result on the batch row. OnBefore reads the
 * house bank and batch data and checks each value. It then writes into a BinMemoryStream a header
 * A record, one C record per batch position and a closing E record carrying the count, the sum and
 * the checksums. Finally it saves the bytes, a file name and an XML-like summary. msConvertName
 * uppercases and cleans names according to the DTAUS_Replace_Chars setting, and mbReplaceDesc
 * decides whether purpose texts are cleaned the same way.
 */
using System;
using System.Windows.Forms;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.BusinessTasks;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.BusinessTasks.Accounting;

namespace dorrador.BusinessTasks.Accounting.PaymentProposal
{
    public partial class DTAUSDA : ISysEvents2
    {
        #region Automatically created event handler methods
        /// <summary>
        /// Does nothing; all export work happens in OnBefore.
        /// </summary>
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
        }

        /// <summary>
        /// Every failed check follows one pattern: a translated message is added to
        /// oClientInfo.oErrors and the parameter object's Error property is set to true. Only when
        /// IgnoreErrors is false is bCancel set and the method left. With IgnoreErrors true, the
        /// faulty value is written into the file as it is. On success bCancel is left untouched.
        /// </summary>
        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            DynamicObject oDynObject;
            // oParam must be a DynamicObject, since any other type throws at this cast; a null
            // parameter is reported and cancels the event whatever IgnoreErrors says.
            oDynObject = (DynamicObject)oParam;

            if (oDynObject == null)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "DTAUS: Fehler bei der Parameterübergabe."));
                bCancel = true;
                return;
            }

            //Datenträger?
            if (oDynObject.get_lProp("OutputType", 0) != 1) return;
            // IgnoreErrors defaults to false, so if the flag is unset the first failed check
            // cancels the whole export.
            bool bIgnoreErrors = oDynObject.get_bProp("IgnoreErrors", false);
            // BatchID selects both the batch row that receives the output and the positions in
            // tdDebitAdviceBatchPos; left unset, every query runs with BatchID=0.
            int lBatchID = oDynObject.get_lProp("BatchID", 0);

            //Variablen initialisieren
            string sBLZ;
            string sKto;
            DateTime dtToday;
            string sBatchNr;
            string sFirmName;
            BinMemoryStream oStream;
            byte[] Filler1;
            int i;
            Recordset oRS;
            Recordset oRS2;
            int lCount;
            long lCheckSumBLZ;
            long lCheckSumKto;
            long lSumEUR;
            int lEurBetrag;
            string sType;
            string sKundNr;
            string sKtoKunde = string.Empty;
            string sBLZKunde = string.Empty;
            string sKundNam = string.Empty;
            string sZweck;
            string sTemp;
            FastString oFastString;

            //Heutiges Datum (ohne Uhrzeit)
            dtToday = DateTime.Today;

            //BLZ des Finanzinstituts
            sBLZ = DataMethods.gsGetDBValue(oClientInfo, "BankNumber", "tdBankAccounts", "BankAccountID=" + oDynObject.get_lProp("BankAccountID", 0), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Spaces are stripped before the length test, so "100 200 30" counts as the
            // eight-character code "10020030".
            sBLZ = StringFunctions.Replace(sBLZ, " ", "", true);

            // The house bank code is checked for length only; the customer bank codes below are
            // also tested for being numeric.
            if (StringFunctions.Len(sBLZ) != 8)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "DTAUS: Die Bankleitzahl ist nicht korrekt angegeben (8 Stellen)."));
                oDynObject.set_Prop("Error", true);
                if (!bIgnoreErrors)
                {
                    bCancel = true;
                    return;
                };
            };

            //Kto des Finanzinstituts
            sKto = DataMethods.gsGetDBValue(oClientInfo, "AccountNumber", "tdBankAccounts", "BankAccountID=" + oDynObject.get_lProp("BankAccountID", 0), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            sKto = StringFunctions.Replace(sKto, " ", "", true);

            // Any non-empty account number passes; it is then padded with leading zeros to ten
            // characters, so "12345" becomes "0000012345".
            if (StringFunctions.Len(sKto) < 1)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "DTAUS: Die Kontonummer ist nicht korrekt angegeben."));
                oDynObject.set_Prop("Error", true);
                if (!bIgnoreErrors)
                {
                    bCancel = true;
                    return;
                };
            };

            // Format für die Sammelbuchung: rechtsbündig mit führenden Nullen
            sKto = StringFunctions.Right("0000000000" + sKto, 10);

            //Buchungsdatum gültig?
            if (! DataTypeFunctions.gbDate(oDynObject.get_dtProp("BookingDate", DateTime.MinValue)))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "DTAUS: Ungültiges Buchungsdatum angegeben."));
                oDynObject.set_Prop("Error", true);
                if (!bIgnoreErrors)
                {
                    bCancel = true;
                    return;
                };
            };

            DateTime argvalue = oDynObject.get_dtProp("BookingDate", DateTime.MinValue);

            //Batchnummer (10 Stellen LLU)
            sBatchNr = DataMethods.gsGetDBValue(oClientInfo, "BatchNumber", "tdDebitAdviceBatches", "BatchID=" + lBatchID, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Pads the batch number with spaces so it fills the ten-character reference; for
            // example "B7" becomes "B7" followed by eight spaces. Spaces are stripped again later
            // to build the file name.
            sBatchNr = StringFunctions.Left(sBatchNr + "         ", 10);

            //Firmenname (27 Stelllen L)
            sFirmName = msConvertName(oClientInfo, GeneralProperties.gsGetGeneralProperty(oClientInfo, "DatabaseDesc", null, 0, 0));
            // The company name comes from the DatabaseDesc general property and goes through
            // msConvertName. It is then padded or cut to exactly 27 characters, the width it fills
            // in both the A and the C records.
            sFirmName = StringFunctions.Left(sFirmName + new string(Convert.ToChar(" "), 27), 27);

            //Erstellung DTAUS
            oStream = new BinMemoryStream();

            // The A record is 128 characters, as its "0128" prefix announces: 4+1+2 for the prefix
            // and codes, bank code 8, eight zeros, name 27, creation date ddMMyy 6, four spaces,
            // account 10, ten zeros, 15+8+24 spaces and a closing "1".
            oStream.Write("0128", false);
            oStream.Write("A", false);
            oStream.Write("LK", false);
            oStream.Write(sBLZ, false);
            Filler1 = new byte[] { 240, 240, 240, 240, 240, 240, 240, 240 };
            for (i = 1; i <= 8; i++) oStream.Write("0", false);
            oStream.Write(sFirmName, false);
            oStream.Write(dtToday.ToString("ddMMyy"), false);
            for (i = 1; i <= 4; i++) oStream.Write(" ", false);
            oStream.Write(sKto, false);
            for (i = 1; i <= 10; i++) oStream.Write("0", false);
            for (i = 1; i <= 15; i++) oStream.Write(" ", false);
            for (i = 1; i <= 8; i++) oStream.Write(" ", false);
            for (i = 1; i <= 24; i++) oStream.Write(" ", false);
            oStream.Write("1", false);

            // Buchungssätze 
            lCount = 0;
            // These totals accumulate over all C records and are written both to the E record and
            // to the summary; each starts at zero on every call.
            lCheckSumBLZ = 0;
            lCheckSumKto = 0;
            lSumEUR = 0;

            // Positions come in whatever order the recordset returns them, since no sort is given.
            // An empty batch still yields an A record and an E record with count 0 and zero sums.
            oRS = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDebitAdviceBatchPos", "BatchID=" + lBatchID, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // For each position the loop gathers a customer number for messages, a bank row found
            // through CustomerBankID, a holder name, a purpose text and an amount in euros.
            while (!(oRS.EOF == true))
            {
                //Kunde aus dem Posten ermitteln
                sKundNr = DataMethods.gsGetDBValue(oClientInfo, "s.CustomerNumber", " tdCustomers s " + " INNER JOIN tdOpenItemsDebtMain o ON o.CustomerID=s.CustomerID ", "o.OpenItemID=" + oRS["OpenItemID"].lValue, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                //Kundenbank
                oRS2 = DataMethods.grsGetDBRecordset(oClientInfo, "BankNumber,BankAccountNumber,BankAccountOwner,DebitAdviceAllowed", "tdBankData", "BankDataID=" + oRS["CustomerBankID"].lValue, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // Starts as false, so a position without a bank row, which is kept only when
                // IgnoreErrors is true, gets transaction type "05".
                bool argbValue = false;
                // Without a bank row, all three customer values are reset to empty so nothing
                // carries over from the previous position; the name is then taken from the
                // customer's address.
                if (oRS2.EOF)
                {
                    sBLZKunde = string.Empty;
                    sKtoKunde = string.Empty;
                    sKundNam = string.Empty;
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "DTAUS: Keine Kundenbank angegeben.") + " " + sKundNr);
                    oDynObject.set_Prop("Error", true);
                    if (!bIgnoreErrors)
                    {
                        bCancel = true;
                        return;
                    };
                }
                else
                {
                    sBLZKunde = StringFunctions.Replace(oRS2["BankNumber"].sValue, " ", "", true);
                    sKtoKunde = StringFunctions.Replace(oRS2["BankAccountNumber"].sValue, " ", "", true);
                    sKundNam = oRS2["BankAccountOwner"].sValue;
                    argbValue = oRS2["DebitAdviceAllowed"].bValue;
                };

                // Falls leer, dann von der Adresse nehmen
                if (sKundNam.bIsNullOrEmpty()) sKundNam = DataMethods.gsGetDBValue(oClientInfo, "a.Name1", "tdAddresses a INNER JOIN tdCustomers s ON a.AddressID=s.AddressID " + " INNER JOIN tdOpenItemsDebtMain o ON o.CustomerID=s.CustomerID ", "o.OpenItemID=" + oRS["OpenItemID"].lValue, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                //Namen Konvertieren
                sKundNam = msConvertName(oClientInfo, sKundNam);
                // The name is tested after conversion, so a name made only of characters that
                // msConvertName removes also fails here.
                if (sKundNam.bIsNullOrEmpty())
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "DTAUS: Fehler beim Ermitteln des Kundennamens.") + " " + sKundNr);
                    oDynObject.set_Prop("Error", true);
                    if (!bIgnoreErrors)
                    {
                        bCancel = true;
                        return;
                    };
                };

                // After spaces are removed, the customer bank code must have exactly eight
                // characters and be numeric.
                if (StringFunctions.Len(sBLZKunde) != 8 || (! DataTypeFunctions.IsNumeric(sBLZKunde)))
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "DTAUS: Die Bankleitzahl des Kunden ist nicht korrekt angegeben.") + " " + sKundNr);
                    oDynObject.set_Prop("Error", true);
                    if (!bIgnoreErrors)
                    {
                        bCancel = true;
                        return;
                    };
                };

                // The customer account must be non-empty and numeric; it is then zero-padded to
                // ten digits like the house account.
                if (StringFunctions.Len(sKtoKunde) < 1 || (! DataTypeFunctions.IsNumeric(sKtoKunde)))
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "DTAUS: Die Kontonummer des Kunden ist nicht korrekt angegeben.") + " " + sKundNr);
                    oDynObject.set_Prop("Error", true);
                    if (!bIgnoreErrors)
                    {
                        bCancel = true;
                        return;
                    };
                };

                // Format für die Sammelbuchung:
                sKtoKunde = StringFunctions.Right("0000000000" + sKtoKunde, 10);

                //Verwendungszweck
                sZweck = oRS["DebitAdviceDesc"].sValue;

                // Falls leer: einstellen
                if (sZweck.bIsNullOrEmpty()) sZweck = DataMethods.gsGetDBValue(oClientInfo, "BaseDataValue", "tdDebitAdviceBaseData", "BaseDataName='DebitAdviceDesc' AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                // Falls immer noch leer: Default
                if (sZweck.bIsNullOrEmpty()) sZweck = "$1";

                // $1 ersetzen mit Rechnungsnummer
                sZweck = StringFunctions.Replace(sZweck, "$1", DataMethods.gsGetDBValue(oClientInfo, "OpenItemNr", "tdOpenItemsDebtMain", "OpenItemID=" + oRS["OpenItemID"].lValue, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData), true);

                //Zweck (27 Stellen L)
                if (mbReplaceDesc(oClientInfo))
                {
                    // The purpose text is the position's DebitAdviceDesc, else the division's
                    // DebitAdviceDesc base data, else "$1". Each "$1" is replaced by the open item
                    // number, so with nothing set up the text is just that number, for example
                    // "4711". The text is converted only when DTAUS_Replace_DescText is set for
                    // the division.
                    sZweck = msConvertName(oClientInfo, sZweck);
                };

                //Währung
                if (oRS["CurrUnit"].sValue != "EUR")
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "DTAUS: Es können nur Euro-Beträge übergeben werden.") + " " + sKundNr);
                    oDynObject.set_Prop("Error", true);
                    if (!bIgnoreErrors)
                    {
                        bCancel = true;
                        return;
                    };
                };

                // Betrag in Ct muss angegeben werden
                lEurBetrag = DataTypeFunctions.glCInt(oRS["DebitAdviceAmount"].cValue * 100);

                //Gutschrift oder Lastschrift?
                if (argbValue)
                {
                    // "04" is used when the bank row's DebitAdviceAllowed flag is true, otherwise
                    // "05".
                    sType = "04";
                }
                else
                {
                    sType = "05";
                };

                //Buchungssatz
                oStream.Write("0245", false);
                // The C record holds eight zeros, the customer bank code and account, thirteen
                // zeros, the type and "000", a space and eleven zeros, then the house bank code
                // and account and the amount.
                oStream.Write("C", false);
                for (i = 1; i <= 8; i++) oStream.Write("0", false);
                oStream.Write(sBLZKunde, false);
                oStream.Write(sKtoKunde, false);
                for (i = 1; i <= 13; i++) oStream.Write("0", false);
                oStream.Write(sType, false);
                oStream.Write("000", false);
                oStream.Write(" ", false);
                for (i = 1; i <= 11; i++) oStream.Write("0", false);
                oStream.Write(sBLZ, false);
                oStream.Write(sKto, false);
                // The amount is in cents: a DebitAdviceAmount of 12.34 times 100 gives 1234, which
                // is written as the eleven digits "00000001234".
                oStream.Write(StringFunctions.Right("00000000000" + lEurBetrag, 11), false);
                for (i = 1; i <= 3; i++) oStream.Write(" ", false);
                // The customer name, company name and purpose are each padded or cut to 27
                // characters, so every following field keeps its fixed position.
                oStream.Write(StringFunctions.Left(sKundNam + new string(Convert.ToChar(" "), 27), 27), false);
                for (i = 1; i <= 8; i++) oStream.Write(" ", false);
                oStream.Write(sFirmName, false);
                oStream.Write(StringFunctions.Left(sZweck + new string(Convert.ToChar(" "), 27), 27), false);

                // After the "1" come two spaces and three "02" codes, the last two each followed
                // by 27 blanks.
                oStream.Write("1", false);
                for (i = 1; i <= 2; i++) oStream.Write(" ", false);
                oStream.Write("02", false);
                oStream.Write("02", false);
                for (i = 1; i <= 27; i++) oStream.Write(" ", false);
                oStream.Write("02", false);
                for (i = 1; i <= 27; i++) oStream.Write(" ", false);
                // The length field says 245, and
                // 4+1+8+8+10+13+2+3+1+11+8+10+11+3+27+8+27+27+1+2+2+2+27+2+27 = 245. These 11
                // spaces bring the written record to 256 characters, which is two 128-character
                // blocks.
                for (i = 1; i <= 11; i++) oStream.Write(" ", false);

                //Prüfsummen erhöhen
                lCount += 1;
                // The long sum adds each position's int cent amount, so two positions of 12.34 and
                // 5.00 give 1734.
                lSumEUR += lEurBetrag;

                long lCheckValue;
                // The checksums add the customer bank codes and the padded accounts as numbers;
                // for example, codes 10020030 and 50010060 sum to 60030090. A value that fails to
                // parse, possible only with IgnoreErrors, adds nothing.
                if (long.TryParse(sBLZKunde, out lCheckValue)) lCheckSumBLZ += lCheckValue;
                if (long.TryParse(sKtoKunde, out lCheckValue)) lCheckSumKto += lCheckValue;

                // The recordset advances last, so every early return above leaves the loop on the
                // failing position.
                oRS.MoveNext();
            };

            //Abschlußwerte
            oStream.Write("0128", false);
            // The E record is 128 characters: the prefix and "E", five spaces, the count 7,
            // thirteen zeros, the account checksum 17, the bank code checksum 17, the cent sum 13
            // and 51 spaces.
            oStream.Write("E", false);

            for (i = 1; i <= 5; i++) oStream.Write(" ", false);
            // The count is zero-padded to seven digits, so 3 positions become "0000003".
            oStream.Write(StringFunctions.Right("0000000" + lCount, 7), false);

            for (i = 1; i <= 13; i++) oStream.Write("0", false);

            oStream.Write(StringFunctions.Right("00000000000000000" + lCheckSumKto, 17), false);
            oStream.Write(StringFunctions.Right("00000000000000000" + lCheckSumBLZ, 17), false);
            oStream.Write(StringFunctions.Right("0000000000000" + lSumEUR, 13), false);

            for (i = 1; i <= 51; i++) oStream.Write(" ", false);

            //Alles speichern
            sTemp = "BatchID=" + lBatchID;

            // Saving is reached only after every position has been written, so an earlier cancel
            // leaves the batch row unchanged. sTemp is the where clause shared by all four
            // updates.
            DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatches", "OutputType=1, BankAccountID =" + oDynObject.get_lProp("BankAccountID", 0), sTemp);
            // The whole stream, A, C and E records in sequence, is stored as binary in
            // OutputContent.
            DataMethods2.gbUpdateBinary(oClientInfo, "tdDebitAdviceBatches", "OutputContent", oStream.ToArray(), sTemp);

            //Filename
            sBatchNr = StringFunctions.Replace(sBatchNr, " ", "", true);
            if (sBatchNr.bIsNullOrEmpty()) sBatchNr = "DTAUS";
            // The file name is the batch number without spaces, cut to eight characters, plus
            // ".txt"; for example "LS 000123456" gives "LS000123.txt", and an empty batch number
            // gives "DTAUS.txt".
            sBatchNr = StringFunctions.Left(sBatchNr, 8) + ".txt";
            DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatches", "OutputFileName=" + DataTools.gsStr2Sql(sBatchNr), sTemp);

            //Statistik
            oFastString = new FastString();
            // The summary lists the batch number read again from the database, the creation date
            // in ddMMyy, the count, the cent sum, both checksums, the house bank code and the
            // padded account.
            oFastString.bAppend("<OutputReportData>" + StringFunctions.vbCrLf());
            oFastString.bAppend("<BatchNumber>");
            oFastString.bAppend(DataMethods.gsGetDBValue(oClientInfo, "BatchNumber", "tdDebitAdviceBatches", sTemp, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData));
            oFastString.bAppend("</BatchNumber>" + StringFunctions.vbCrLf());
            oFastString.bAppend("<BookingDate>");
            oFastString.bAppend(dtToday.ToString("ddMMyy"));
            oFastString.bAppend("</BookingDate>" + StringFunctions.vbCrLf());
            oFastString.bAppend("<Count>");
            oFastString.bAppend(lCount);
            oFastString.bAppend("</Count>" + StringFunctions.vbCrLf());
            oFastString.bAppend("<SumEUR>");
            oFastString.bAppend(lSumEUR.ToString());
            oFastString.bAppend("</SumEUR>" + StringFunctions.vbCrLf());
            oFastString.bAppend("<ChecksumKto>");
            oFastString.bAppend(lCheckSumKto.ToString());
            oFastString.bAppend("</ChecksumKto>" + StringFunctions.vbCrLf());
            oFastString.bAppend("<ChecksumBLZ>");
            oFastString.bAppend(lCheckSumBLZ.ToString());
            oFastString.bAppend("</ChecksumBLZ>" + StringFunctions.vbCrLf());
            oFastString.bAppend("<BLZ>");
            oFastString.bAppend(sBLZ);
            oFastString.bAppend("</BLZ>" + StringFunctions.vbCrLf());
            oFastString.bAppend("<Kto>");
            oFastString.bAppend(sKto);
            oFastString.bAppend("</Kto>" + StringFunctions.vbCrLf());
            oFastString.bAppend("</OutputReportData>" + StringFunctions.vbCrLf());

            // The summary text is stored in the OutputReportData memo of the same batch row.
            DataMethods2.gbUpdateMemo(oClientInfo, "tdDebitAdviceBatches", "OutputReportData", oFastString.sString, sTemp);

        }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
        }
        #endregion Automatically created event handler methods
        //##########################################################################################################
        #region Private methods 
        //##########################################################################################################

        private bool mbReplaceDesc(ClientInfo oClientInfo)
        {
            // Reads a per-division boolean general property, with false used when it is unset.
            return GeneralProperties.gbGetGeneralProperty(oClientInfo, "DTAUS_Replace_DescText", false, oClientInfo.oClientProperties.lDivisionNr, 0);
        }

        /// <summary>
        /// Uppercases the text, turns ';', quotes and backticks into spaces and "&amp;AMP;" into
        /// "&amp;", then applies the DTAUS_Replace_Chars mode. Mode -1 writes umlauts and ß as OE,
        /// AE, UE and SS, so "Müller &amp; Söhne" becomes "MUELLER &amp; SOEHNE". Mode 2 maps them
        /// to single characters. Any nonzero mode then removes characters whose Asc value is 0x81
        /// or more.
        /// </summary>
        private string msConvertName(ClientInfo oClientInfo, string sName)
        {
            // Ersatzzeichen ermitteln
            int lColMode = GeneralProperties.glGetGeneralProperty(oClientInfo, "DTAUS_Replace_Chars", null, oClientInfo.oClientProperties.lDivisionNr, 0);

            // Uppercasing first lets the uppercase umlaut replacements below also catch lowercase
            // input.
            sName = StringFunctions.UCase(sName);

            //Grobe Ersetzungen
            sName = StringFunctions.Replace(sName, "&AMP;", "&", false);
            // The match is against "&AMP;" because the text is already uppercase, so "&amp;" in
            // the source turns into "&".
            sName = StringFunctions.Replace(sName, ";", " ", false);
            sName = StringFunctions.Replace(sName, "\"", " ", false);
            sName = StringFunctions.Replace(sName, "'", " ", false);
            sName = StringFunctions.Replace(sName, (StringFunctions.Chr(96)).ToString(), " ", false);

            if (lColMode == -1)
            {
                sName = StringFunctions.Replace(sName, "Ö", "OE", true);
                sName = StringFunctions.Replace(sName, "Ä", "AE", true);
                sName = StringFunctions.Replace(sName, "Ü", "UE", true);
                sName = StringFunctions.Replace(sName, "ß", "SS", true);
            }
            else if (lColMode == 2)
            {
                // All four replacement characters lie below 0x81, so the filter below keeps them.
                sName = StringFunctions.Replace(sName, "Ö", StringFunctions.Chr(0x5C), true);
                sName = StringFunctions.Replace(sName, "Ü", StringFunctions.Chr(0x5D), true);
                sName = StringFunctions.Replace(sName, "Ä", StringFunctions.Chr(0x5B), true);
                sName = StringFunctions.Replace(sName, "ß", StringFunctions.Chr(0x7E), true);
            };

            // Mode 0 skips filtering and returns uppercase text with any umlauts intact. Modes
            // other than -1 and 2 filter without replacing umlauts first, so those pass only if
            // their Asc value is below 0x81.
            if (lColMode != 0)
            {
                // Alle nicht zugelassenen Zeichen löschen
                char[] aChars;
                int i;
                char cChar;
                FastString oFstr;
                oFstr = new FastString();
                aChars = sName.ToCharArray();
                for (i = 0; i <= aChars.Length - 1; i++)
                {
                    cChar = aChars[i];
                    if (StringFunctions.Asc(cChar) < 0x81) oFstr.bAppend(cChar);
                };

                // Only the characters that passed the Asc test remain, in their original order.
                sName = oFstr.sString;
            };

            return sName;
        }
        #endregion Private methods 
    }
}
