/*
 * Prints the cover sheet for a DTAUS batch from the XML summary that DTAUSDebt stores on
 * tdPaymentDebtBatches. Every entry point takes the batch ID from the txtBatchID element of the
 * parameter XML. The page count reports one page only when summary data exists, and the body reads
 * that summary and swaps it for HTML text in a single column.
 */
using dorrador.Sys;

using dorrador.Sys.Main;
using dorrador.Sys.Data;

using dorrador.Sys.Xml;
using dorrador.Sys.Tools;

using dorrador.BusinessTasks;
using dorrador.BusinessTasks.Reporting;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;

namespace dorrador.BusinessTasks.Accounting.PaymentProposal
{
	public class DTAUSReportDebt : IRptInterface
	{
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			return "";
		}
		
		/// <summary>
		/// A missing or non-numeric batch ID converts to 0 and yields a prompt text; otherwise an
		/// empty string is returned.
		/// </summary>
		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString) 
		{
			int lBatchID;
			lBatchID = mlGetBatchID(oClientInfo, sParams);
			if (lBatchID==0) return Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie einen Zahlungsstapel an.");
			return "";
		}
		
		/// <summary>
		/// One left-aligned column, which receives the HTML cover sheet built in grsGetRptBody.
		/// </summary>
		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader gsGetRptHeader;
			gsGetRptHeader = new clsRptHeader();
			gsGetRptHeader.gAddItem("*", "", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Left, "", 0);
			return gsGetRptHeader;
		}
		
		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset grsGetRptBody;
			int lBatchID;
			
			lBatchID = mlGetBatchID(oClientInfo, sParams);
			grsGetRptBody = DataMethods.grsGetDBRecordset(oClientInfo,"OutputReportData" ,"tdPaymentDebtBatches","BatchID="+lBatchID,"","", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			
			// With no matching batch row, the empty recordset is returned as it is.
			if (!grsGetRptBody.EOF)
			{
				string sVal; 
				decimal cVal;
				FastString fsText = new FastString();

				sVal = grsGetRptBody[0].sValue;
				// SumEUR is stored in cents, so dividing by 100 gives euros, e.g. 1234 prints as
				// 12.34 formatted with two decimals.
				cVal = DataTypeFunctions.gcCCur(XmlFunctions.gsGetXMLText(sVal, "SumEUR")) / 100;
				
				fsText.bAppend("<br><font size=\"4\" >");
				fsText.bAppend("Begleitzettel<br>");
				fsText.bAppend("Belegloser Datenträgeraustausch<br>");
				fsText.bAppend("Sammelüberweisungsauftrag<br><br>");
				fsText.bAppend("Name der Diskette: "+XmlFunctions.gsGetXMLText(sVal, "BatchNumber")+"<br>");
				fsText.bAppend("Erstellungsdatum: "+XmlFunctions.gsGetXMLText(sVal, "BookingDate")+"<br>");
				fsText.bAppend("Anzahl C Sätze: "+XmlFunctions.gsGetXMLText(sVal, "Count")+"<br>");
				fsText.bAppend("Summe EUR: "+DataTypeFunctions.gsFormatNumber(cVal,2)+"<br>");
				fsText.bAppend("Kontrollsumme Kontonummern: "+XmlFunctions.gsGetXMLText(sVal, "ChecksumKto")+"<br>");
				fsText.bAppend("Kontrollsumme Bankleitzahlen: "+XmlFunctions.gsGetXMLText(sVal, "ChecksumBLZ")+"<br>");
				fsText.bAppend("Einreicher BLZ/Kto: "+XmlFunctions.gsGetXMLText(sVal, "BLZ")+" / "+XmlFunctions.gsGetXMLText(sVal, "Kto")+"<br>");
				fsText.bAppend("<br><br><br><br><br>Ort, Datum<br>");
				fsText.bAppend("<br><br><br><br><br>Firma, Unterschrift<br>");
				// The summary XML in the first field is overwritten with the HTML text in the
				// returned recordset; the table row is not changed.
				grsGetRptBody[0].Value = fsText.sString;
			}
			return grsGetRptBody;

		}
		
		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null;
		}
		
		/// <summary>
		/// Returns 1 only when a batch ID is given and its OutputReportData is filled, i.e. after
		/// DTAUSDebt has run for that batch.
		/// </summary>
		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int lBatchID;
			string sVal;
			
			lBatchID = mlGetBatchID(oClientInfo, sParams);
			if (lBatchID==0)
			{
				return 0;
			}
			else
			{
				sVal = DataMethods.gsGetDBValue(oClientInfo, "OutputReportData" ,"tdPaymentDebtBatches","BatchID="+lBatchID,"", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				if (sVal.bIsNullOrEmpty())
				{
					return 0;
				}
				else
				{
					return 1;
				}
			}
		}
		
		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}
		
		/// <summary>
		/// Non-numeric or missing values are assumed to convert to 0, which the callers treat as no
		/// batch.
		/// </summary>
		private int mlGetBatchID(ClientInfo oClientInfo, string sParams)
		{
			return DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtBatchID")); 
		}
	}
}
