/*
 * Renders a one-page cover sheet for a SEPA debt payment batch from the XML summary stored in
 * tdPaymentDebtBatches.OutputReportData. Every entry point takes the batch ID from the txtBatchID
 * element of sParams. The page count is 1 only when the batch has summary data, and the body
 * returns that single column with its XML replaced by HTML lines. Caption, footers and group
 * footers are empty, and the header holds one left-aligned column.
 */
using System.Collections.Generic;
using dorrador.Sys.Data;
using myf = dorrador.Sys.Main;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Data;


namespace dorrador.BusinessTasks.Accounting.PaymentSEPA
{
    public class SEPAPaymentReportDebt : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
    {
        #region Implementierung IRptInterface

        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return "";
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // A batch ID of 0 produces the prompt to choose a batch; any other ID gives an empty
            // info string.
            int lBatchID=mlGetBatchID(oClientInfo, sParams);
            if (lBatchID == 0)
                return myf.Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie einen SEPA-Zahlungsstapel an.");
            else
                return "";
        }

        public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader oRptHeader = new dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader();

            oRptHeader.gAddItem("*", "", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);

            return oRptHeader;
        }

        /// <summary>
        /// The recordset column is overwritten in place, so the caller receives HTML instead of the
        /// stored XML; for an unknown batch the empty recordset is returned unchanged.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rs;
            int lBatchID = mlGetBatchID(oClientInfo, sParams);
            rs = DataMethods.grsGetDBRecordset(oClientInfo, "OutputReportData", "tdPaymentDebtBatches", "BatchID=" + lBatchID, "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!rs.EOF)
            {
                FastString sb = new FastString();
                string sXmlDoc = rs[0].sValue;
                // SumEUR is divided by 100 before formatting, so a stored 12345 is shown as 123.45
                // EUR.
                decimal cSum = DataTypeFunctions.gcCCur(XmlFunctions.gsGetXMLText(sXmlDoc, "SumEUR", "")) / 100;
                sb.bAppend("<br><font size=\"4\" >");
                sb.bAppend("SEPA-Begleitzettel<br>");
                sb.bAppend("Belegloser Datenträgeraustausch<br>");
                sb.bAppend("Sammelüberweisungsauftrag<br><br>");
                sb.bAppend("Name der XML-Datei: " + XmlFunctions.gsGetXMLText(sXmlDoc, "FileName", "") + "<br>");
                sb.bAppend("Name der Diskette: " + XmlFunctions.gsGetXMLText(sXmlDoc, "BatchNumber", "") + "<br>");
                sb.bAppend("Datei-ID: " + XmlFunctions.gsGetXMLText(sXmlDoc, "MessageID", "") + "<br>");
                // The execution date falls back to the booking date when no DueDate is stored,
                // while the creation date always shows BookingDate.
                string sDueDate= XmlFunctions.gsGetXMLText(sXmlDoc, "DueDate", "");
                if (sDueDate.bIsNullOrEmpty())
                    sDueDate = XmlFunctions.gsGetXMLText(sXmlDoc, "BookingDate", "");
                sb.bAppend("Erstellungsdatum: " + XmlFunctions.gsGetXMLText(sXmlDoc, "BookingDate", "") + "<br>");
                sb.bAppend("Ausführungsdatum: " + sDueDate + "<br>");
                sb.bAppend("Anzahl überweisungen: " + XmlFunctions.gsGetXMLText(sXmlDoc, "Count", "") + "<br>");
                sb.bAppend("Summe der Beträge (EUR): " + myf.Currencies.gsCurrFormat(oClientInfo, cSum, "EUR", 2) + "<br>");
                sb.bAppend("<br><br><br><br><br>");
                sb.bAppend("BIC des Absenders: " + XmlFunctions.gsGetXMLText(sXmlDoc, "BIC", "") + "<br>");
                sb.bAppend("IBAN des Absenders: " + XmlFunctions.gsGetXMLText(sXmlDoc, "IBAN", "") + "<br>");
                sb.bAppend("<br><br><br><br><br>Ort, Datum<br>");
                sb.bAppend("<br><br><br><br><br>Firma, Unterschrift<br>");
                rs[0].Value = sb.sString;
            }
            return rs;
        }

        public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        /// <summary>
        /// Reports one page when the batch has summary data and none when the ID is 0 or
        /// OutputReportData is empty, so a batch without generated SEPA output prints nothing.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lBatchID = mlGetBatchID(oClientInfo, sParams);
            if (lBatchID == 0)
                return 0;
            else
            {
                string sXmlDoc = DataMethods.gsGetDBValue(oClientInfo, "OutputReportData", "tdPaymentDebtBatches", "BatchID=" + lBatchID, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (sXmlDoc.bIsNullOrEmpty())
                    return 0;
                else
                    return 1;
            }
        }

        public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }
        #endregion

        #region Funktionen
        /// <summary>
        /// Reads txtBatchID from the parameter XML and converts it to an integer.
        /// </summary>
        private int mlGetBatchID(ClientInfo oClientInfo, string sParams)
        {
            return DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtBatchID", ""));
        }
        #endregion
    }
}
