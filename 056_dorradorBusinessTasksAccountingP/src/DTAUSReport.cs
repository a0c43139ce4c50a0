/*
 * Renders the printable cover sheet for a DTAUS batch as a one-page report. The batch comes from
 * the txtBatchID element of the report parameters. The page count is 1 only when the batch row has
 * OutputReportData, the XML summary that DTAUS.OnBefore writes. grsGetRptBody turns that XML into
 * HTML text inside the single returned field.
 */
namespace dorrador.BusinessTasks.Accounting.PaymentProposal
{
   using dorrador.BusinessTasks.Reporting.wfIRptInterface;
   using dorrador.Sys.Data;
   using dorrador.Sys.Tools;
   using dorrador.Sys.Xml;
   using dorrador.Sys.Main;
   
	public class DTAUSReport : IRptInterface
	{
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
         return "";
      }

		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
         int lBatchID;
         // A BatchID of 0 counts as no batch chosen and yields a prompt message; otherwise the
         // info string is empty.
         lBatchID = mlGetBatchID(oClientInfo, sParams);
         if (lBatchID == 0)
         {
            return Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie einen Zahlungsstapel an.");
         }
         return "";
      }

		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
         clsRptHeader oHeader = new clsRptHeader();
         oHeader.gAddItem("*", "", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_LEFT_TOP, "", 0);
         return oHeader;
		}

		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
         Recordset rsData;
         // Nur eine Seite wird generiert
         int lBatchID;
         lBatchID = mlGetBatchID(oClientInfo, sParams);
         // Only OutputReportData is selected, so rsData[0] is that field; for a missing batch row
         // the empty recordset is returned as is. lPage is not used, since the page count never
         // exceeds one.
         rsData = DataMethods.grsGetDBRecordset(oClientInfo, "OutputReportData", "tdPaymentBatches", "BatchID=" + lBatchID.ToString(), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
         if (!rsData.EOF)
         {
            decimal cSumEUR;
            FastString fsData = new FastString();
            string sData = rsData[0].sValue;
            
            // SumEUR is stored in cents, so dividing by 100 gives euros; e.g. "123456" is printed
            // with two decimals as 1234.56.
            cSumEUR = DataTypeFunctions.gcCCur(XmlFunctions.gsGetXMLText(sData, "SumEUR", "")) / 100;
            fsData.bAppend("<br><font size=\"4\" >");
            fsData.bAppend("Begleitzettel<br>");
            fsData.bAppend("Belegloser Datenträgeraustausch<br>");
            fsData.bAppend("Sammelüberweisungsauftrag<br><br>");
            fsData.bAppend("Name der Diskette: " + XmlFunctions.gsGetXMLText(sData, "BatchNumber", "") + "<br>");
            fsData.bAppend("Erstellungsdatum: " + XmlFunctions.gsGetXMLText(sData, "BookingDate", "") + "<br>");
            fsData.bAppend("Anzahl C Sätze: " + XmlFunctions.gsGetXMLText(sData, "Count", "") + "<br>");
            fsData.bAppend("Summe EUR: " + DataTypeFunctions.gsFormatNumber(cSumEUR, 2) + "<br>");
            fsData.bAppend("Kontrollsumme Kontonummern: " + XmlFunctions.gsGetXMLText(sData, "ChecksumKto", "") + "<br>");
            fsData.bAppend("Kontrollsumme Bankleitzahlen: " + XmlFunctions.gsGetXMLText(sData, "ChecksumBLZ", "") + "<br>");
            fsData.bAppend("Einreicher BLZ/Kto: " + XmlFunctions.gsGetXMLText(sData, "BLZ", "") + " / " + XmlFunctions.gsGetXMLText(sData, "Kto", "") + "<br>");
            fsData.bAppend("<br><br><br><br><br>Ort, Datum<br>");
            fsData.bAppend("<br><br><br><br><br>Firma, Unterschrift<br>");
            // The HTML replaces the XML as the value of the returned field, and the report shows
            // that value.
            rsData[0].Value = fsData.sString;
         }
         return rsData;
      }

		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
         return null;
      }

		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
         int lBatchID;
         lBatchID = mlGetBatchID(oClientInfo, sParams);
         if (lBatchID == 0)
         {
				return 0;
			}
         else {	// Überprüfung ob es zum Datensatz auch Daten gibt; erst dann eine Seite zurückgeben
            // A batch with an ID but without summary data yields no page, so the report stays
            // empty until DTAUS output has been created.
            string sOutput = DataMethods.gsGetDBValue(oClientInfo, "OutputReportData", "tdPaymentBatches", "BatchID=" + lBatchID.ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				if (sOutput.bIsNullOrEmpty())
					return 0;
				else
			   	return 1;
         }
      }

		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
         return null;
      }

      // Nachfolgende Methoden sind Hilfsmethoden
      private int mlGetBatchID(ClientInfo oClientInfo, string sParams)
		{
         // Converts the txtBatchID element of the XML parameters with glCInt; callers treat a
         // result of 0 as no batch chosen.
         return DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtBatchID", ""));
      }
   }
}
