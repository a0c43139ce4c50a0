/*
 * Builds a SEPA credit-transfer file for a payment batch inside a before-event, but only when the
 * passed parameter object has OutputType 2. OnBefore checks the house bank account, the booking
 * date and each batch position's currency and supplier bank data. It hands each payment, or each
 * group of combined payments, to an SEPAPayments builder, then stores the generated content, a
 * file name and an XML summary in the batch row. Most failed checks add a translated error, set
 * "Error" on the parameters, set bCancel and return at once, so a later step runs only after every
 * earlier check has passed. The static gsCheckBankData overloads check a recipient's name, its
 * IBAN and, on request, its BIC, and return an empty string when all checks pass.
 */
using System;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;

using PublicEnums=dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Accounting.PaymentSEPA
{
  /// <summary>
  /// Implements the three event hooks, and only OnBefore does any work.
  /// </summary>
  public class SEPAPayment : ISysEvents2
  {
    public void OnAfter(ClientInfo oClientInfo, string sPublisher,string sEventName, string sParams, object oParam,ref bool bError, ref string sMsg)
    {
       
    }

    /// <summary>
    /// oParam must be a DynamicObject carrying OutputType, Konfipay, BatchID, BankAccountID,
    /// BookingDate and CombineOpenItems. Failures are reported through oClientInfo.oErrors and
    /// bCancel, not through exceptions.
    /// </summary>
    public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam,ref bool bCancel, ref string sMsg)
    {
      // This is a direct cast, so an oParam of another type throws InvalidCastException instead of
      // reaching the null check below.
      DynamicObject oPaymentParams =  (DynamicObject) oParam;

      if (oPaymentParams == null)
      {
        // This check cannot set the "Error" property, because there is no parameter object to set
        // it on.
        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "SEPA: Fehler bei der Parameterübergabe."));
        bCancel = true;
        return;
      }

      // Nur bei SEPA fortfahren.
      if (oPaymentParams.get_lProp("OutputType", 0) != 2)
      {
        return;
      }

      // Fix! SEPA-Formular holen.
      int lSEPAVersion = 0;
      // Konfipay asks for version 5. Otherwise 0 is passed to the builder.
      if (oPaymentParams.get_bProp("Konfipay", false) == true)
      {
        lSEPAVersion = 5;
      }

      SEPAPayments oSEPAPayments = new SEPAPayments(oClientInfo, lSEPAVersion);
      // All later BIC rules compare against this version as the builder reports it, which can
      // differ from the one requested.
      lSEPAVersion = oSEPAPayments.SEPAVersion;

      int lBatchID = oPaymentParams.get_lProp("BatchID", 0);

      string sOwnerIBAN = DataMethods.gsGetDBValue(oClientInfo, "IBAN", "tdBankAccounts", "BankAccountID=" + oPaymentParams.get_lProp("BankAccountID", 0), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
      if( SEPATools.gbCheckIBAN(sOwnerIBAN) == false )
      {
        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "SEPA: Die IBAN der Hausbank ist nicht korrekt angegeben (Prüfziffern)."));
        oPaymentParams.set_Prop("Error", true);
        bCancel = true;
        return;
      }

      // SEPA.CheckBIC is read per division with a default of 0. With 1 and version 3 or higher,
      // the BIC is left out. With -1, an invalid BIC cancels the export. With any other value, an
      // invalid BIC is blanked for version 3 or higher and kept as it is below version 3.
      int lCheckBIC = GeneralProperties.glGetGeneralProperty(oClientInfo, "SEPA.CheckBIC", 0, oClientInfo.oClientProperties.lDivisionNr, 0);
      string sOwnerBIC;
      // In this branch the house BIC is never read, so the report's BIC element ends up empty as
      // well.
      if (lSEPAVersion >= 3 && lCheckBIC == 1)
      {
        sOwnerBIC = "";
      }
      else
      {
        sOwnerBIC = DataMethods.gsGetDBValue(oClientInfo, "BIC", "tdBankAccounts", "BankAccountID=" + oPaymentParams.get_lProp("BankAccountID", 0), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
        if (SEPATools.gbCheckBIC(sOwnerBIC) == false)
        {
          // For example, with CheckBIC 0 and version 3 an invalid BIC becomes "". With version 2
          // the same BIC is passed on unchanged.
          if (lCheckBIC == -1)
          {
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "SEPA: Der BIC der Hausbank ist nicht korrekt angegeben."));
            oPaymentParams.set_Prop("Error", true);
            bCancel = true;
            return;
          }
          else if (lSEPAVersion >= 3)
          {
            sOwnerBIC = "";
          }
        }
      }

      // The bank-specific schema is optional and is applied only when it is not empty.
      string sBankXSD = DataMethods.gsGetDBValue(oClientInfo, "BankXSD", "tdBankAccounts", "BankAccountID=" + oPaymentParams.get_lProp("BankAccountID", 0), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

      // If the booking date is missing, the default of DateTime(0) goes to gbDate, and the export
      // is cancelled whenever gbDate rejects the date.
      DateTime dBookingDate = oPaymentParams.get_dtProp("BookingDate", new DateTime(0));
      if( DataTypeFunctions.gbDate(dBookingDate) == false)
      {
        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "SEPA: Ungültiges Buchungsdatum angegeben."));
        oPaymentParams.set_Prop("Error", true);
        bCancel = true;
        return;
      }

      // The same filter selects both the batch row in tdPaymentBatches and its positions in
      // tdPaymentBatchPos.
      string sWhere = "BatchID=" + lBatchID;

      // Batchnummer laden für Exportdatei.
      string sBatchNumber = DataMethods.gsGetDBValue(oClientInfo, "BatchNumber", "tdPaymentBatches", sWhere, "", PublicEnums.wfEnumDataSources.wfDataSourceData);

      // Absender setzen
      string sSender = SEPATools.getSenderName(oClientInfo, oPaymentParams.get_lProp("BankAccountID", 0));
      // The sender must be set and must pass isValid before the header and the payments are added.
      oSEPAPayments.setPaymentSender(sSender, sOwnerIBAN, sOwnerBIC);
      if (oSEPAPayments.isValid() == false)
      {
        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "SEPA: Die Absenderdaten sind ungültig."));
        oPaymentParams.set_Prop("Error", true);
        bCancel = true;
        return;
      }

      if (sBankXSD.bIsNotNullOrEmpty())
      {
        oSEPAPayments.setSEPAHeader(sBankXSD);
      }

      // Termin aus tdPaymentBatches holen
      String[] asPayDesc = new String[16];
      // This due date becomes the send date at the end. It defaults to DateTime(0) when the column
      // is empty.
      DateTime dFutDate = DataMethods.gdtGetDBValue(oClientInfo, "DueDate", "tdPaymentBatches", sWhere, new DateTime(0), PublicEnums.wfEnumDataSources.wfDataSourceData);
      for (int lStrCount = 0; lStrCount <= 15; lStrCount++)
      {
        asPayDesc[lStrCount] = "";
      }

      string sPositionFields;
      string sTables;
      
      // sPositionFields is passed as a separate query argument from the selected fields. Combining
      // only merges consecutive rows whose SupplierBankID and CurrUnit match the running sum.
      sPositionFields = "p.SupplierBankID,p.CurrUnit";
      sTables = "tdPaymentBatchPos p INNER JOIN tdOpenItemsCredMain m ON p.OpenItemID=m.OpenItemID INNER JOIN tdSuppliers s ON m.SupplierID=s.SupplierID";
      
      // Bei jedem Export wird die SummenPos neu bestimmt, wobei die bestehenden SummenPos gelöscht werden.
      // Die bestehenden SummenPos werden visuel nur beim Export gelöscht
      // und gehören nicht zur Batchklasse, deswegen keine Anpassung in der Klasse, sondern nur hier!      
      string sPositionFields2 = "p.PosID,p.OpenItemID,p.SupplierBankID,p.PaymentDesc,p.CurrUnit,p.PaymentAmount,s.SupplierNumber,m.OpenItemNr";
      // Before the sums are rebuilt, SumPosID is cleared on every position of this batch, so no
      // link from an earlier export survives.
      DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatchPos", "SumPosID=NULL", sWhere);
      Recordset rsSource = DataMethods.grsGetDBRecordset(oClientInfo, sPositionFields2, sTables, sWhere, "", sPositionFields, PublicEnums.wfEnumDataSources.wfDataSourceData);

      string sDescBaseData = DataMethods.gsGetDBValue(oClientInfo, "BaseDataValue", "tdDebitAdviceBaseData", "BaseDataName='PaymentDesc' AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
      DynamicObject oDynSumPos = null;
      int lCombineOpenItems = oPaymentParams.get_lProp("CombineOpenItems", 0);

      // Combining happens only when CombineOpenItems is non-zero and there is more than one row. A
      // single row always takes the direct path.
      bool bCombineOpenItems = lCombineOpenItems == 0 ? false : (rsSource.RecordCount > 1);
      int lPaymentDescLength = 0;

      if(bCombineOpenItems == true)
      {
        oDynSumPos = new DynamicObject();
        // The description length limit is needed only for the check in mbCombine.
        lPaymentDescLength = SEPATools.getPaymentDescLength(oClientInfo);
      }

      while (rsSource.EOF == false)
      {
        string sCurrUnit = rsSource["CurrUnit"].sValue;
        string sSupplierNumber = rsSource["SupplierNumber"].sValue;

        // A single non-EUR position cancels the whole export, and the error names that position's
        // supplier number.
        if (sCurrUnit != "EUR")
        {
          oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "SEPA: Es können nur Euro-Beträge übergeben werden.") + " " + sSupplierNumber);
          oPaymentParams.set_Prop("Error", true);
          bCancel = true;
          return;
        }

        int lSupplierBankID = rsSource["SupplierBankID"].lValue;

        // The bank data comes from tdBankDataS, keyed by the position's SupplierBankID. If no row
        // is found, the export is cancelled.
        Recordset rsSupplierBank = grsGetSupplierBank(oClientInfo, lSupplierBankID);

        if (rsSupplierBank.EOF == true)
        {
          oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "SEPA: Keine Lieferantenbank angegeben.") + " " + sSupplierNumber);
          oPaymentParams.set_Prop("Error", true);
          bCancel = true;
          return;
        }

        string sOwnerIBANRec = rsSupplierBank["BankIBAN"].sValue;

        //Kann in der Datei leer sein
        string sOwnerBICRec;
        string sName = rsSupplierBank["BankAccountOwner"].sValue;
        string sErrorCheck = null;

        // The recipient BIC follows the same rules as the house BIC. With CheckBIC -1, however,
        // the error is collected in sErrorCheck and reported together with the supplier number.
        if (lSEPAVersion >= 3 && lCheckBIC == 1)
        {
          sOwnerBICRec = "";
        }
        else
        {
          sOwnerBICRec = rsSupplierBank["BankBIC"].sValue;

          if( SEPATools.gbCheckBIC(sOwnerBICRec) == false)
          {
            if (lCheckBIC == -1)
            {
              sErrorCheck = Dictionary.gsTranslate(oClientInfo, "SEPA: Der BIC des Empfängers ist nicht korrekt angegeben. " + sName);
            }
            else if(lSEPAVersion >= 3)
            {
              // Berechnung von oben nochmals setzen
              sOwnerBICRec = "";
            }
          }
        }

        // The name and IBAN check runs only if the BIC check found nothing. The three-argument
        // overload does not check the BIC again.
        if (string.IsNullOrEmpty(sErrorCheck) == true)
        {
          sErrorCheck = gsCheckBankData(oClientInfo, sName, sOwnerIBANRec);
        }

        if (string.IsNullOrEmpty(sErrorCheck) == false)
        {
          oClientInfo.oErrors.bAdd(sErrorCheck + " " + sSupplierNumber);
          oPaymentParams.set_Prop("Error", true);
          bCancel = true;
          return;
        }

        string sOpenItemNr = rsSource["OpenItemNr"].sValue;
        // The description comes from the position's own text, or from the division's PaymentDesc
        // base data, or from the "$1" fallback.
        string sDesc = msGetPaymentDesc(oClientInfo, rsSource["PaymentDesc"].sValue, sOpenItemNr, sDescBaseData);

        asPayDesc[0] = sDesc;
        decimal cPaymentAmount = rsSource["PaymentAmount"].cValue;

        // oDynSumPos holds the pending group. For the first row its SupplierBankID reads as 0, so
        // unless the ID really is 0, mbCombine fails, nothing is emitted because PosID is 0, and
        // the group starts from that row.
        if (bCombineOpenItems == true)
        {
          // For example, with banks 7, 7, 9 and amounts 10, 20, 5, row 1 starts a group, row 2
          // raises it to 30 with texts joined by ", ", and row 3 emits 30 and starts a new group
          // of 5. The 5 is emitted after the loop.
          if (mbCombine(oDynSumPos, lCombineOpenItems, lSupplierBankID, sCurrUnit, sDesc, lPaymentDescLength))
          {
            // The position is linked to the group's PosID, which is the first row of the group.
            // The update must affect exactly one row, or the export is cancelled.
            if (DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatchPos", "SumPosID=" + oDynSumPos.get_lProp("PosID", 0), "PosID=" + rsSource["PosID"].lValue) == 1)
            {
              oDynSumPos.set_Prop("PaymentAmount", oDynSumPos["PaymentAmount", decimal.Zero] + cPaymentAmount);
              oDynSumPos.set_Prop("PaymentDesc", oDynSumPos.get_sProp("PaymentDesc", "") + ", " + sDesc);
              oDynSumPos.set_Prop("OpenItemNr", oDynSumPos.get_sProp("OpenItemNr", "") + ", " + sOpenItemNr);
            }
            else
            {
              oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der Daten!"));
              oPaymentParams.set_Prop("Error", true);
              bCancel = true;
              return;
            }
          }
          else
          {
            // A non-zero PosID means a previous group is still pending, and it must be emitted
            // before the new group replaces it.
            if (oDynSumPos.get_lProp("PosID", 0) != 0)
            {
              asPayDesc[0] = oDynSumPos.get_sProp("PaymentDesc", "");
              cPaymentAmount = oDynSumPos["PaymentAmount", decimal.Zero];
              string sOpenItemNr2 = oDynSumPos.get_sProp("OpenItemNr", "");

              oSEPAPayments.addPayment(oDynSumPos.get_sProp("BankAccountOwner", ""), oDynSumPos.get_sProp("BankIBAN", ""), oDynSumPos.get_sProp("BankBIC", ""), asPayDesc, cPaymentAmount, sOpenItemNr2);
              if (oSEPAPayments.isValid() == false)
              {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "SEPA: Die Zahlungsposition ist ungültig.") + " " + oDynSumPos.get_sProp("SupplierNumber", "") + "/" + cPaymentAmount + "/" + asPayDesc[0] + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, oSEPAPayments.getErrorText()));
                oPaymentParams.set_Prop("Error", true);
                bCancel = true;
                return;
              }
            }


            // The group is re-initialised from the current row. The bank fields are not part of
            // rsSource, so they are stored separately for the later addPayment call.
            DynamicObjectTools.gbInit(oDynSumPos, rsSource);
            oDynSumPos.set_Prop("PaymentDesc", sDesc);
            oDynSumPos.set_Prop("BankAccountOwner", sName);
            oDynSumPos.set_Prop("BankIBAN", sOwnerIBANRec);
            oDynSumPos.set_Prop("BankBIC", sOwnerBICRec);
          }
        }
        else
        {

          // Buchen
          oSEPAPayments.addPayment(sName, sOwnerIBANRec, sOwnerBICRec, asPayDesc, cPaymentAmount, sOpenItemNr);
          // Without combining, each position becomes its own payment and is validated at once.
          if (oSEPAPayments.isValid() == false)
          {
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "SEPA: Die Zahlungsposition ist ungültig.") + " " + sSupplierNumber + "/" + cPaymentAmount + "/" + asPayDesc[0] + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, oSEPAPayments.getErrorText()));
            oPaymentParams.set_Prop("Error", true);
            bCancel = true;
            return;
          }

        }


        rsSource.MoveNext();
      }

      // The last pending group is emitted here, because the loop emits a group only when the next
      // one starts.
      if (bCombineOpenItems == true)
      {
        asPayDesc[0] = oDynSumPos.get_sProp("PaymentDesc", "");
        oSEPAPayments.addPayment(oDynSumPos.get_sProp("BankAccountOwner", ""), oDynSumPos.get_sProp("BankIBAN", ""), oDynSumPos.get_sProp("BankBIC", ""), asPayDesc, oDynSumPos["PaymentAmount", decimal.Zero], oDynSumPos.get_sProp("OpenItemNr", ""));

        if (oSEPAPayments.isValid() == false)
        {
          oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "SEPA: Die Zahlungsposition ist ungültig.") + " " + oDynSumPos.get_sProp("SupplierNumber", "") + "/" + oDynSumPos["PaymentAmount", decimal.Zero] + "/" + asPayDesc[0] + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, oSEPAPayments.getErrorText()));
          oPaymentParams.set_Prop("Error", true);
          bCancel = true;
          return;
        }
      }

      // Termin setzen
      oSEPAPayments.setSendDate(dFutDate);

      // Datei generieren
      string sDataSEPA = oSEPAPayments.getSEPAContent();

      // Success requires that the builder is still valid and the content is not empty. Only then
      // are the file, the file name and the report data written.
      if (oSEPAPayments.isValid() == true && StringFunctions.Len(sDataSEPA) > 0)
      {
        BinMemoryStream bmsFile = new BinMemoryStream();
        // The generated text is stored as binary OutputContent, next to OutputType 2 and the bank
        // account used.
        bmsFile.Write(sDataSEPA, false);

        DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatches", "OutputType=2, BankAccountID =" + oPaymentParams.get_lProp("BankAccountID", 0), sWhere);
        DataMethods2.gbUpdateBinary(oClientInfo, "tdPaymentBatches", "OutputContent", bmsFile.ToArray(), sWhere);


        // Spaces are stripped from the batch number. For example, "B 12" becomes "SEPAB12.xml",
        // and an empty number gives "SEPAPayment.xml".
        sBatchNumber = StringFunctions.Replace(sBatchNumber, " ", "", true);
        if (sBatchNumber.bIsNullOrEmpty())
        {
          sBatchNumber = "SEPAPayment.xml";
        }
        else
        {
          sBatchNumber = "SEPA" + sBatchNumber + ".xml";
        }

        // Suchabfragen nach Belegen mit diesem Namen sind möglich, wenn OutputFilename in tdPaymentBatches verfügt
        DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatches", "OutputFileName=" + DataTools.gsStr2Sql(sBatchNumber), sWhere);
      }
      else
      {
        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "SEPA: Beim Erzeugen der SEPA-Daten ist ein Fehler aufgetreten!.") + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, oSEPAPayments.getErrorText()));
        oPaymentParams.set_Prop("Error", true);
        bCancel = true;
        return;
      }

      //----- Deckblatt, Bericht: Inhalt für das Reportdeckblatt -----
      FastString sbReportData = new FastString();

      // The element names must match the ones SEPAPaymentReport reads from OutputReportData.
      sbReportData.bAppend("<OutputReportData>" + StringFunctions.vbCrLf());
      sbReportData.bAppend("<BatchNumber>");
      // The batch number is read from the database again, in its raw form, whereas FileName holds
      // the rewritten name.
      sbReportData.bAppend(DataMethods.gsGetDBValue(oClientInfo, "BatchNumber", "tdPaymentBatches", sWhere, "", PublicEnums.wfEnumDataSources.wfDataSourceData));
      sbReportData.bAppend("</BatchNumber>" + StringFunctions.vbCrLf());
      sbReportData.bAppend("<BookingDate>");
      // BookingDate holds the current date in dd.MM.yyyy format, not the booking date from the
      // parameters.
      sbReportData.bAppend(DateTime.Now.ToString("dd.MM.yyyy"));
      sbReportData.bAppend("</BookingDate>" + StringFunctions.vbCrLf());
      DateTime dtDateTime = DataMethods.gdtGetDBValue(oClientInfo, "DueDate", "tdPaymentBatches", sWhere, new DateTime(0), PublicEnums.wfEnumDataSources.wfDataSourceData);
      // The due date falls back to the current date when it is not a valid date.
      if (!DataTypeFunctions.gbDate(dtDateTime))
        dtDateTime = DateTime.Now;
      sbReportData.bAppend("<DueDate>");
      sbReportData.bAppend(dtDateTime.ToString("dd.MM.yyyy"));
      sbReportData.bAppend("</DueDate>" + StringFunctions.vbCrLf());
      sbReportData.bAppend("<Count>");
      sbReportData.bAppend(oSEPAPayments.getExchangeCount().ToString());
      sbReportData.bAppend("</Count>" + StringFunctions.vbCrLf());
      sbReportData.bAppend("<SumEUR>");
      // SEPAPaymentReport divides this value by 100 before formatting it as EUR.
      sbReportData.bAppend(oSEPAPayments.getSumAmounts());
      sbReportData.bAppend("</SumEUR>" + StringFunctions.vbCrLf());
      sbReportData.bAppend("<FileName>");
      sbReportData.bAppend(sBatchNumber);
      sbReportData.bAppend("</FileName>" + StringFunctions.vbCrLf());
      sbReportData.bAppend("<MessageID>");
      sbReportData.bAppend(oSEPAPayments.getMessageID());
      sbReportData.bAppend("</MessageID>" + StringFunctions.vbCrLf());
      sbReportData.bAppend("<BIC>");
      sbReportData.bAppend(sOwnerBIC); // = Owner bank bic
      sbReportData.bAppend("</BIC>" + StringFunctions.vbCrLf());
      sbReportData.bAppend("<IBAN>");
      sbReportData.bAppend(sOwnerIBAN); // = Owner bank IBAN
      sbReportData.bAppend("</IBAN>" + StringFunctions.vbCrLf());

      sbReportData.bAppend("</OutputReportData>" + StringFunctions.vbCrLf());

      // The summary is stored as memo text, and the report later loads it by BatchID.
      DataMethods2.gbUpdateMemo(oClientInfo, "tdPaymentBatches", "OutputReportData", sbReportData.sString, sWhere);
    }

    /// <summary>
    /// Returns true when the pending group has the same SupplierBankID and CurrUnit. In mode 1 the
    /// joined description must also fit: a group text of 130 characters plus 10 new ones plus 1
    /// gives 141, which exceeds a limit of 140 and so starts a new group. Any other non-zero mode
    /// skips the length check.
    /// </summary>
    private bool mbCombine(DynamicObject oDynSumPos, int lCombineOpenItems, int lSupplierBankID, string sCurrUnit, string sDesc, int lPaymentDescLength)
    {
      if (oDynSumPos.get_lProp("SupplierBankID", 0) == lSupplierBankID && oDynSumPos.get_sProp("CurrUnit", "") == sCurrUnit)
      {
        if (lCombineOpenItems == 1)
        {
          if (oDynSumPos.get_sProp("PaymentDesc", "").Length + sDesc.Length + 1 > lPaymentDescLength)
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


    public void OnInfo(ClientInfo oClientInfo, string sPublisher,string sEventName, string sParams, object oParam, ref string sMsg)
    {

    }

    //********************************************************************************************
    /// <summary>
    /// Generiert den Verwendungszweck (Vorbelegung) inkl. Ersetzungsvarianten
    /// </summary>
    /// <param name="oClientInfo"></param>
    /// <param name="sDesc">Vorgabewert Verwendungszweck</param>
    /// <param name="sOPNumber">OffenePostenNr.</param>
    /// <param name="sDescBaseData">Description BaseData</param>
    /// <returns>Generierter Verwendungszweck</returns>
    private string msGetPaymentDesc(ClientInfo oClientInfo, string sDesc, string sOPNumber, string sDescBaseData)
    {
      // The fallback order is the position's own text, then the base data text, then "$1", so the
      // result is never empty.
      if (sDesc.bIsNullOrEmpty()) sDesc = sDescBaseData;
      if (sDesc.bIsNullOrEmpty()) sDesc = "$1";

      // Every "$1" is replaced by the open item number. For example, "Rechnung $1" with open item
      // "4711" becomes "Rechnung 4711".
      sDesc = StringFunctions.Replace(sDesc, "$1", sOPNumber, true);
      return sDesc;
    }

    /// <summary>
    /// Holt eine Zeile Recordset zur Lieferantenbank
    /// </summary>
    /// <param name="oClientInfo"></param>
    /// <param name="lSupplierBankID"></param>
    /// <returns>SupplierDataIBANBIC</returns>
    public static Recordset grsGetSupplierBank(ClientInfo oClientInfo, int lSupplierBankID)
    {
      // The lookup matches BankDataID against the given ID. The owner name falls back to the
      // address's Name1 when BankAccountOwner is NULL, and the recordset is empty when there is no
      // match.
      return DataMethods.grsGetDBRecordset(oClientInfo, "b.BankIBAN, b.BankBIC, COALESCE(b.BankAccountOwner, a.Name1) AS BankAccountOwner", "tdSuppliers s INNER JOIN tdAddresses a ON s.AddressID = a.AddressID INNER JOIN tdBankDataS b ON b.SupplierID = s.SupplierID", "b.BankDataID=" + lSupplierBankID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);   
    }


    /// <summary>
    /// Every overload ends in the five-argument version. The BIC is checked only when oParams is
    /// given and its CheckBIC is true.
    /// </summary>
    public static string gsCheckBankData(ClientInfo oClientInfo, Recordset rsBank)
    {
       return gsCheckBankData(oClientInfo, rsBank, null);
    }

    public static string gsCheckBankData(ClientInfo oClientInfo, Recordset rsBank, DynamicObject oParams)
    {
      // An empty recordset is reported as a missing supplier bank, so the field reads below happen
      // only when a row exists.
      if (rsBank.EOF == true)
      {
        return Dictionary.gsTranslate(oClientInfo, "SEPA: Keine Lieferantenbank angegeben.");
      }
      else
      {
        string sSupplierName = rsBank["BankAccountOwner"].sValue;
        string sSupplierIBAN = rsBank["BankIBAN"].sValue;
        string sSupplierBIC = rsBank["BankBIC"].sValue;

        return gsCheckBankData(oClientInfo, sSupplierName, sSupplierIBAN, sSupplierBIC, oParams);
      }
    }

    public static string gsCheckBankData(ClientInfo oClientInfo, string sNamePos, string sIBANPos)
    {
      return gsCheckBankData(oClientInfo, sNamePos, sIBANPos, null, null);
    }

    //Keine Pflichtheit
    public static string gsCheckBankData(ClientInfo oClientInfo, string sNamePos, string sIBANPos, string sBICPos)
    {
      return gsCheckBankData(oClientInfo, sNamePos, sIBANPos, sBICPos, null);
    }

    //Keine Pflichtheit
    public static string gsCheckBankData(ClientInfo oClientInfo, string sNamePos, string sIBANPos, string sBICPos, DynamicObject oParams)
    {
      // The checks run in order (name, then IBAN, then BIC on request) and return the first error.
      // An empty string means everything passed.
      if (sNamePos.bIsNullOrEmpty())
        return Dictionary.gsTranslate(oClientInfo, "SEPA: Fehler beim Ermitteln des Empfängernamens.");

      // Unlike the house IBAN, the recipient IBAN is only checked for being non-empty here.
      if (StringFunctions.Len(sIBANPos) < 1)
        return Dictionary.gsTranslate(oClientInfo, "SEPA: Die IBAN des Empfängers ist nicht korrekt angegeben. " + sNamePos);

      if (oParams != null && oParams.get_bProp("CheckBIC", false) == true)
      { 
        if(SEPATools.gbCheckBIC(sBICPos) == false)
          return Dictionary.gsTranslate(oClientInfo, "SEPA: Der BIC des Empfängers ist nicht korrekt angegeben. " + sNamePos);
      }

      return string.Empty;
    }    
  }
}
