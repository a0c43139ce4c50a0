/*
 * Turns the OutputReportData XML that the SEPA export stored on a payment batch into a one-page
 * HTML cover sheet. Each method reads the batch ID from the txtBatchID element of sParams. The
 * page count is 0 when there is no batch ID or no stored data, and 1 otherwise. The body swaps the
 * stored XML for formatted text. Caption, footers and group footers are empty.
 */
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;

using dorrador.BusinessTasks.Reporting.wfIRptInterface;

using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Accounting.PaymentSEPA
{
  public class SEPAPaymentReport : IRptInterface
  {
    public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
    {
      return "";
    }

    public string gsGetRptInfoString(ClientInfo oClientInfo , string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
    {
      // A batch ID of 0 produces the prompt to choose a batch, and any other ID produces no
      // message.
      int lBatchID = mlGetBatchID(oClientInfo, sParams);

      if (lBatchID == 0)
        return Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie einen SEPA-Zahlungsstapel an.");

      return "";
    }
    
    public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
    {
      clsRptHeader oHeader = new clsRptHeader();
      // There is a single left-aligned column, which the HTML body below fills.
      oHeader.gAddItem("*", "", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);

      return oHeader;
    }

    public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
    {
      Recordset rsBody;
 
      int lBatchID = mlGetBatchID(oClientInfo, sParams);

      rsBody = DataMethods.grsGetDBRecordset(oClientInfo, "OutputReportData", "tdPaymentBatches", "BatchID=" + lBatchID, "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

      if(rsBody.EOF == false)
      {
        FastString sbEnd = new FastString();
        string sReportData = rsBody[0].sValue;
        // The stored sum is divided by 100. For example, "12345" becomes 123.45 and is formatted
        // with two decimals.
        decimal cSumEUR = DataTypeFunctions.gcCCur(XmlFunctions.gsGetXMLText(sReportData, "SumEUR", "")) / 100m;

        sbEnd.bAppend("<br><font size=\"4\" >");
        sbEnd.bAppend("SEPA-Begleitzettel<br>");
        sbEnd.bAppend("Belegloser Datenträgeraustausch<br>");
        sbEnd.bAppend("Sammelüberweisungsauftrag<br><br>");
        sbEnd.bAppend("Name der XML-Datei: " + XmlFunctions.gsGetXMLText(sReportData, "FileName", "") + "<br>");
        sbEnd.bAppend("Name der Diskette: " + XmlFunctions.gsGetXMLText(sReportData, "BatchNumber", "") + "<br>");
        sbEnd.bAppend("Datei-ID: " + XmlFunctions.gsGetXMLText(sReportData, "MessageID", "") + "<br>");
        string sFuturdate = XmlFunctions.gsGetXMLText(sReportData, "DueDate", "");
        // The execution date falls back to BookingDate when DueDate is empty.
        if (sFuturdate.bIsNullOrEmpty()) sFuturdate = XmlFunctions.gsGetXMLText(sReportData, "BookingDate", "");
        sbEnd.bAppend("Erstellungsdatum: " + XmlFunctions.gsGetXMLText(sReportData, "BookingDate", "") + "<br>");
        sbEnd.bAppend("Ausführungsdatum: " + sFuturdate + "<br>");
        sbEnd.bAppend("Anzahl überweisungen: " + XmlFunctions.gsGetXMLText(sReportData, "Count", "") + "<br>");
        sbEnd.bAppend("Summe der Beträge (EUR): " + Currencies.gsCurrFormat(oClientInfo, cSumEUR, "EUR", 2) + "<br>");
        sbEnd.bAppend("<br><br><br><br><br>");
        sbEnd.bAppend("BIC des Absenders: " + XmlFunctions.gsGetXMLText(sReportData, "BIC", "") + "<br>");
        sbEnd.bAppend("IBAN des Absenders: " + XmlFunctions.gsGetXMLText(sReportData, "IBAN", "") + "<br>");
        sbEnd.bAppend("<br><br><br><br><br>Ort, Datum<br>");
        sbEnd.bAppend("<br><br><br><br><br>Firma, Unterschrift<br>");

        // The first field's XML is replaced by the built HTML, so the report shows the cover sheet
        // instead of raw data.
        rsBody[0].Value = sbEnd.sString;
      }
      return rsBody;
    }

    public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
    {
      return null;
    }

    public int glGetRptPageCount(ClientInfo oClientInfo , string sParams, ref string sInfoText)
    {
      int lBatchID = mlGetBatchID(oClientInfo, sParams);
      if (lBatchID == 0) return 0;

      // The page count depends on whether report data has been stored, so a batch that was never
      // exported yields no page.
      string sOutput = DataMethods.gsGetDBValue(oClientInfo, "OutputReportData", "tdPaymentBatches", "BatchID=" + lBatchID, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

      if (sOutput.bIsNullOrEmpty()) return 0;

      return 1;
    }

    public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
    {
      return null;
    }

    //*************************************************************************************
    //Hilfsroutinen
    //*************************************************************************************

    private int mlGetBatchID(ClientInfo oClientInfo, string sParams)
    {
      // Callers treat a result of 0 as meaning that no batch was selected.
      return DataTypeFunctions.glCInt( XmlFunctions.gsGetXMLText(sParams , "txtBatchID" , "")); 
    }
   
  }
}
