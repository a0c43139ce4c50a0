/*
 * Renders the DTAUS cover sheet of a debit advice batch as a one-page report. The batch ID comes
 * from txtBatchID in the report parameters, and a missing or zero ID gives an info prompt and a
 * page count of 0. The body reads the batch's stored OutputReportData XML and replaces that field
 * with HTML text built from its totals and checksums.
 */
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Xml;
using static dorrador.Sys.Data.DataMethods;
using static dorrador.Sys.Tools.DataTypeFunctions;
using static dorrador.Sys.Data.PublicEnums;
using static dorrador.Sys.Main.BaseNumberFormat;
using System.Collections.Generic;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Accounting.PaymentProposal
{
    /// <summary>
    /// DTAUS Zahlungsverkehrsreport
    /// </summary>
    public class DTAUSDAReport : IRptInterface
	{
        /// <summary>
        /// The report has no caption.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			return "";
		}

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
		{
			int lBatchID = mlGetBatchID (oClientInfo, sParams);
			if (lBatchID == 0)
				return Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie einen Lastschriftenstapel an.");
			else
				return "";
		}

        /// <summary>
        /// A single left-aligned column "*" holds the whole HTML body.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oHeader = new clsRptHeader();
			
			oHeader.gAddItem("*", "", wfEnumAligns.Left);
			
			return oHeader;
		}

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			int lBatchID = mlGetBatchID (oClientInfo, sParams);

			string sFilter = "BatchID=" + lBatchID;

			// Only the OutputReportData column is read, so the HTML goes into field 0 of the
			// returned recordset.
			Recordset rst = DataMethods.grsGetDBRecordset(oClientInfo, "OutputReportData" , "tdDebitAdviceBatches", sFilter, "", "");

			if (!rst.EOF)
			{
                string sXML = rst[0].sValue;

                // SumEUR is divided by 100, so a stored "12345" is shown as 123.45.
                decimal fltSumEUR = gcCCur(XmlFunctions.gsGetXMLText(sXML, "SumEUR")) / 100;

                FastString osFormattedOutput = new FastString();

				osFormattedOutput.bAppend("<br><font size=\"4\" >");
				osFormattedOutput.bAppend("Begleitzettel<br>");
				osFormattedOutput.bAppend("Belegloser Datenträgeraustausch<br>");
				osFormattedOutput.bAppend("Sammeleinziehungsauftrag<br><br>");

				osFormattedOutput.bAppend("Name der Diskette: " + XmlFunctions.gsGetXMLText(sXML, "BatchNumber") + "<br>");
				osFormattedOutput.bAppend("Erstellungsdatum: " + XmlFunctions.gsGetXMLText(sXML, "BookingDate") + "<br>");
				osFormattedOutput.bAppend("Anzahl C Sätze: " + XmlFunctions.gsGetXMLText(sXML, "Count") + "<br>");
				osFormattedOutput.bAppend("Summe EUR: " + DataTypeFunctions.gsFormatNumber(fltSumEUR, 2) + "<br>");
                osFormattedOutput.bAppend("Kontrollsumme Kontonummern: " + XmlFunctions.gsGetXMLText(sXML, "ChecksumKto") + "<br>");
                osFormattedOutput.bAppend("Kontrollsumme Bankleitzahlen: " + XmlFunctions.gsGetXMLText(sXML, "ChecksumBLZ") + "<br>");
                osFormattedOutput.bAppend("Einreicher BLZ/Kto: " + XmlFunctions.gsGetXMLText(sXML, "BLZ") + " / " + XmlFunctions.gsGetXMLText(sXML, "Kto") + "<br>");
				osFormattedOutput.bAppend("<br><br><br><br><br>Ort, Datum<br>");
				osFormattedOutput.bAppend("<br><br><br><br><br>Firma, Unterschrift<br>");
				
				// The XML in the field is overwritten with the formatted HTML, and the recordset
				// is returned to the report engine with that HTML.
				rst[0].Value = osFormattedOutput.sString;
			}

			return rst;
		}

        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null;
		}

        /// <summary>
        /// One page exists only when a batch ID is given and its OutputReportData is not empty;
        /// otherwise there are 0 pages.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int lBatchID = mlGetBatchID (oClientInfo, sParams);
			if (lBatchID == 0)
				return 0;

			string sFilter = "BatchID=" + lBatchID;

			string sData = DataMethods.gsGetDBValue(oClientInfo, "OutputReportData", "tdDebitAdviceBatches", sFilter, "");

			if (string.IsNullOrEmpty(sData))
				return 0;

			return 1;
		}

        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}

		/// <summary>
		/// Callers treat a result of 0 as no batch given.
		/// </summary>
		private int mlGetBatchID (ClientInfo oClientInfo, string sParams)
		{
			return glCInt (XmlFunctions.gsGetXMLText(sParams, "txtBatchID"));
		}

	}
}
