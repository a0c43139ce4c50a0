/*
 * Fills the placeholders in mail text templates for creditor payment, debt payment and debit
 * advice runs, and turns a list view into a stored PDF. Each Change...Placeholders method looks
 * for the $PaymentPositions$ and $DueDate$ tokens in the template. For the first token it loads
 * the positions of one summary position through the matching rs...Recordset query, and
 * msGetPaymentPositionsHtml renders them as an HTML table. For the second it uses the latest
 * DueDate of the batch rows with that PosID. mlGetListViewPDFDocument works apart from these
 * methods: it converts a list view's print HTML to a PDF and saves it as a private document.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows.Forms;

using dorrador.Sys.Print.PdfDocument;
using dorrador.FrontendSystem.AspSystem;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Document;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Accounting.PaymentProposal
{
    /// <summary>
    /// Holds only static helpers, so no state is carried from one call to the next.
    /// </summary>
    public class ProposalMailingTools
    {
        /// <summary>
        /// The template is changed in place through ref. Nothing happens when lSumPosID is zero or
        /// negative, or when the template is null or empty. Positions are read from the creditor
        /// payment tables.
        /// </summary>
        public static void ChangePaymentPlaceholders(ClientInfo oClientInfo, ref string sTextTemplate, int lSumPosID) 
        {
            if (lSumPosID > 0 && string.IsNullOrEmpty(sTextTemplate) == false)
            {
                // A result above zero means the token was found. The positions query and the HTML
                // building run only when the template asks for them.
                if (StringFunctions.InStr(-1, sTextTemplate, "$PaymentPositions$", false) > 0)
                {
                    string sHTML = msGetPaymentPositionsHtml(oClientInfo,
                                                    rsGetPaymentPositionsRecordset(oClientInfo, lSumPosID));
                    sTextTemplate = StringFunctions.Replace(sTextTemplate, "$PaymentPositions$", sHTML, false);
                }
                if (StringFunctions.InStr(-1, sTextTemplate, "$DueDate$", false) > 0)
                {
                    // The latest DueDate of the matching batch rows is read. DateTime.MinValue
                    // comes back as the default when there is no row.
                    DateTime dtDueDate = DataMethods.gdtGetDBValue(oClientInfo, "MAX(DueDate)",
                      "tdPaymentBatches pb INNER JOIN tdpaymentbatchpos pbp ON pb.BatchID=pbp.BatchID",
                      "PosID=" + lSumPosID.ToString(), DateTime.MinValue, wfEnumDataSources.wfDataSourceData);

                    // When no due date is found, the $DueDate$ token is left in the text
                    // unchanged. ToShortDateString formats the date by the current culture.
                    if (dtDueDate > DateTime.MinValue)
                        sTextTemplate = StringFunctions.Replace(sTextTemplate, "$DueDate$", dtDueDate.ToShortDateString(), false);
                }
            }
        }
        /// <summary>
        /// Follows the same steps as ChangePaymentPlaceholders, but both the positions and the due
        /// date come from the debt payment batch tables.
        /// </summary>
        public static void ChangePaymentDebtPlaceholders(ClientInfo oClientInfo, ref string sTextTemplate, int lSumPosID)
        {
            if (lSumPosID > 0 && string.IsNullOrEmpty(sTextTemplate) == false)
            {
                if (StringFunctions.InStr(-1, sTextTemplate, "$PaymentPositions$", false) > 0)
                {
                    string sHTML = msGetPaymentPositionsHtml(oClientInfo,
                                                    rsGetPaymentDebtPositionsRecordset(oClientInfo, lSumPosID));
                    sTextTemplate = StringFunctions.Replace(sTextTemplate, "$PaymentPositions$", sHTML, false);
                }
                if (StringFunctions.InStr(-1, sTextTemplate, "$DueDate$", false) > 0)
                {
                    DateTime dtDueDate = DataMethods.gdtGetDBValue(oClientInfo, "MAX(DueDate)",
                      "tdPaymentDebtBatches pb INNER JOIN tdpaymentDebtbatchpos pbp ON pb.BatchID=pbp.BatchID",
                      "PosID=" + lSumPosID.ToString(), DateTime.MinValue, wfEnumDataSources.wfDataSourceData);

                    if (dtDueDate > DateTime.MinValue)
                        sTextTemplate = StringFunctions.Replace(sTextTemplate, "$DueDate$", dtDueDate.ToShortDateString(), false);
                }
            }
        }
        /// <summary>
        /// Follows the same steps as ChangePaymentPlaceholders, but both the positions and the due
        /// date come from the debit advice batch tables.
        /// </summary>
        public static void ChangeDebitAdvicePlaceholders(ClientInfo oClientInfo, ref string sTextTemplate, int lSumPosID)
        {
            if (lSumPosID > 0 && string.IsNullOrEmpty(sTextTemplate) == false)
            {
                if (StringFunctions.InStr(-1, sTextTemplate, "$PaymentPositions$", false) > 0)
                {
                    string sHTML = msGetPaymentPositionsHtml(oClientInfo,
                                                    rsGetDebitAdvicePositionsRecordset(oClientInfo, lSumPosID));
                    sTextTemplate = StringFunctions.Replace(sTextTemplate, "$PaymentPositions$", sHTML, false);
                }
                if (StringFunctions.InStr(-1, sTextTemplate, "$DueDate$", false) > 0)
                {
                    DateTime dtDueDate = DataMethods.gdtGetDBValue(oClientInfo, "MAX(DueDate)",
                      "tdDebitAdviceBatches pb INNER JOIN tdDebitAdvicebatchpos pbp ON pb.BatchID=pbp.BatchID",
                      "PosID=" + lSumPosID.ToString(), DateTime.MinValue, wfEnumDataSources.wfDataSourceData);

                    if (dtDueDate > DateTime.MinValue)
                        sTextTemplate = StringFunctions.Replace(sTextTemplate, "$DueDate$", dtDueDate.ToShortDateString(), false);
                }
            }
        }
        internal static Recordset rsGetPaymentDebtPositionsRecordset(ClientInfo oClientInfo, int lSumPosID)
        {
            // The filter matches the summary position itself (PosID) and every position grouped
            // under it (SumPosID). A position with no children therefore still yields its own row.
            string sWhere = "SumPosID=" + lSumPosID.ToString() + " OR PosID=" + lSumPosID.ToString();

            // Aliasing the payment amount as Amount lets msGetPaymentPositionsHtml read a single
            // column name from all three queries.
            string sFields = "InitialDate,oi.DueDate,PaymentDesc,pb.BookingDate,BookingText,PaymentAmount as Amount," +
                    "pbp.CurrUnit,CashDiscountAmount,OpenItemNr";

            string sTable = "tdPaymentDebtBatches pb INNER JOIN tdpaymentDebtbatchpos pbp ON pb.BatchID=pbp.BatchID " +
                            "INNER JOIN tdOpenItemsDebtMain oi ON pbp.OpenItemID=oi.OpenItemID";

            // Ordering by open item number and then by initial date fixes the row order of the
            // HTML table.
            string sOrderBy = "OpenItemNr,InitialDate";

            return DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTable, sWhere, string.Empty, sOrderBy,
                                                 wfEnumDataSources.wfDataSourceData);
        }
        /// <summary>
        /// Debit advice variant. DebitAdviceAmount is aliased to Amount, and the query joins the
        /// same debt open items table as the debt payment query.
        /// </summary>
        internal static Recordset rsGetDebitAdvicePositionsRecordset(ClientInfo oClientInfo, int lSumPosID)
        {
            string sWhere = "SumPosID=" + lSumPosID.ToString() + " OR PosID=" + lSumPosID.ToString();

            string sFields = "InitialDate,oi.DueDate,DebitAdviceDesc,pb.BookingDate,BookingText,DebitAdviceAmount as Amount," +
                    "pbp.CurrUnit,CashDiscountAmount,OpenItemNr";

            string sTable = " tdDebitAdviceBatches pb INNER JOIN tdDebitAdvicebatchpos pbp ON pb.BatchID=pbp.BatchID " +
                            "INNER JOIN tdOpenItemsDebtMain oi ON pbp.OpenItemID=oi.OpenItemID";

            string sOrderBy = "OpenItemNr,InitialDate";

            return DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTable, sWhere, string.Empty, sOrderBy,
                                                 wfEnumDataSources.wfDataSourceData);
        }
        /// <summary>
        /// Creditor payment variant. It joins tdOpenItemsCredMain, and unlike the other two queries
        /// it selects no BookingDate.
        /// </summary>
        internal static Recordset rsGetPaymentPositionsRecordset(ClientInfo oClientInfo, int lSumPosID)
        {
            string sWhere = "SumPosID=" + lSumPosID.ToString() + " OR PosID=" + lSumPosID.ToString();

            string sFields = "InitialDate,oi.DueDate,PaymentDesc,BookingText,PaymentAmount as Amount," +
                    "pbp.CurrUnit,CashDiscountAmount,OpenItemNr";

            string sTable = "tdPaymentBatches pb INNER JOIN tdPaymentBatchPos pbp ON pb.BatchID=pbp.BatchID " +
                            "INNER JOIN tdOpenItemsCredMain oi ON pbp.OpenItemID=oi.OpenItemID";

            string sOrderBy = "OpenItemNr,InitialDate";

            return DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTable, sWhere, string.Empty, sOrderBy,
                                                 wfEnumDataSources.wfDataSourceData);
        }
        /// <summary>
        /// Builds a table with a header row, one row per record and a totals row. An empty
        /// recordset gives an empty string, which then replaces the token. The recordset is read
        /// twice: the first pass decides whether a discount column is needed, and the second writes
        /// the rows.
        /// </summary>
        internal static string msGetPaymentPositionsHtml(ClientInfo oClientInfo, Recordset rs)
        {
			StringBuilder sbHTML = new StringBuilder();
			if(rs.EOF)
                return string.Empty;

            string sCurrUnit = string.Empty;
            decimal cAmountSum = 0, cSkontoSum = 0;

            bool bCashDiscountExists = false;
            while (rs.EOF == false)
            {
                // The first pass stops at the first nonzero CashDiscountAmount. The discount
                // column appears in the header, the rows and the totals only if some record has a
                // discount, so every row has as many cells as the header.
                if (rs["CashDiscountAmount"].cValue != 0) // Skonto ungleich 0
                {
                    bCashDiscountExists = true;
                    break;
                }
                rs.MoveNext();
            }
            // Rewinding is required because the first pass may have left the recordset at EOF, and
            // the second loop would then write no rows.
            rs.MoveFirst();

            sbHTML.AppendLine("<table border=\"1\" style=\"width:50%\">");
			sbHTML.AppendLine("<tr>");
			sbHTML.AppendLine("<td width=\"250\"><span id=\"Lab1\"><b>OP-Nr</b></span></td>");
			sbHTML.AppendLine("<td align=\"right\"><span id=\"Lab2\"><b>" + Dictionary.gsTranslate(oClientInfo, "Betrag") + "</b></span></td>");

            if(bCashDiscountExists)
                sbHTML.AppendLine("<td align=\"right\"><span id=\"Lab3\"><b>" + Dictionary.gsTranslate(oClientInfo, "Skonto") + "</b></span></td>"); 
            
			sbHTML.AppendLine("<td><span id=\"Lab4\"><b>" + Dictionary.gsTranslate(oClientInfo, "Wkz") + "</b></span></td>");
			sbHTML.AppendLine("</tr>");
			// A running counter gives each cell span its own id across all rows. For example, with
			// the discount column row 1 uses Label1 to Label4 and row 2 uses Label5 to Label8;
			// without it each row takes three ids.
			int lCumLabelIndex = 0;
			while(rs.EOF == false)
            {
                // sCurrUnit is overwritten on every row, so the totals row shows the currency of
                // the last record. The sums add each row's amount as it stands.
                sCurrUnit = rs["CurrUnit"].sValue;
                decimal cAmount = rs["Amount"].cValue;
                decimal cSkonto = rs["CashDiscountAmount"].cValue;
                cAmountSum += cAmount;
                cSkontoSum += cSkonto;
                sbHTML.AppendLine("<tr>");
                lCumLabelIndex++;
                sbHTML.AppendLine("<td width=\"250\"><span id=\"Label" + lCumLabelIndex.ToString() + "\">" + rs["OpenItemNr"].sValue + "</span></td>");
                lCumLabelIndex++;
                sbHTML.AppendLine("<td align=\"right\" nowrap><span id=\"Label" + lCumLabelIndex.ToString() + "\">" +
                                   Currencies.gsCurrFormat(oClientInfo, cAmount, sCurrUnit, -1) + "</span></td>");
                if (bCashDiscountExists)
                {
                    lCumLabelIndex++;
                    sbHTML.AppendLine("<td align=\"right\" nowrap><span id=\"Label" + lCumLabelIndex.ToString() + "\">" +
                                       Currencies.gsCurrFormat(oClientInfo, cSkonto, sCurrUnit, -1) + "</span></td>");
                }
                lCumLabelIndex++;
                sbHTML.AppendLine("<td><span id=\"Label" + lCumLabelIndex.ToString() + "\">" + sCurrUnit + "</span></td>");
                sbHTML.AppendLine("</tr>");
                
                rs.MoveNext();
            }

			// The totals row uses fixed span ids, which are separate from the running Label ids of
			// the data rows.
			sbHTML.AppendLine("<tr>");
			sbHTML.AppendLine("<td width=\"250\"><span id=\"L1\"><b>" + Dictionary.gsTranslate(oClientInfo, "Summe:") + "</b></span></td>");
			sbHTML.AppendLine("<td align=\"right\" nowrap><span id=\"L2\"><b>" + Currencies.gsCurrFormat(oClientInfo, cAmountSum, sCurrUnit, -1) + "</b></span></td>");
            if (bCashDiscountExists)
                sbHTML.AppendLine("<td align=\"right\" nowrap><span id=\"L3\"><b>" +
                        Currencies.gsCurrFormat(oClientInfo, cSkontoSum, sCurrUnit, -1) + "</b></span></td>");
			sbHTML.AppendLine("<td><span id=\"L3\"><b>" + sCurrUnit + "</b></span></td>");
			sbHTML.AppendLine("</tr>");

			sbHTML.AppendLine("</table>");

			return sbHTML.ToString();
		}
        /// <summary>
        /// sError is written only in the catch block. A list view with no content also returns 0
        /// but leaves sError as it was.
        /// </summary>
        internal static int mlGetListViewPDFDocument(ClientInfo oClientInfo, string sListViewDatapage, string sRecordID,
                ref string sError)
        {
            // Legt das PDF-Dokument im privaten Dokumenten Ordner ab und gibt die DocPosID zurück.
            // Bei Fehler wird 0 zurückgegeben.
            int functionReturnValue = 0;
            try
            {
                string @sListViewHTML = FrontendMethods.gsGetListViewPrintHTML(oClientInfo, sListViewDatapage, sRecordID);
                // Removing the empty document wrapper turns a list view with no content into an
                // empty string, so no PDF is created for it.
                @sListViewHTML = @sListViewHTML.Replace("<html><body></body></html>","");
                if(!string.IsNullOrEmpty(@sListViewHTML))
                {
                    var oPdfDoc = new PDFDocument();
                    oPdfDoc.SetPageSettingsStd(oClientInfo, 0); // 0 = wfPageOrientationPortrait
                    oPdfDoc.TransformLandscape(); // or do not call to remain in portrait
                    // The EmbedFontsInPDF general property is converted to a bool. Fonts are
                    // embedded before any HTML is written.
                    if(DataTypeFunctions.gbCBool(GeneralProperties.gvntGetGeneralProperty(oClientInfo, "EmbedFontsInPDF", null, 0, 0)))
                    {
                        oPdfDoc.gbEmbedSystemFonts(oClientInfo);
                    }
                    // The list view markup is wrapped back into a single HTML element before it is
                    // rendered to PDF.
                    oPdfDoc.bWriteHTML("<HTML>" + @sListViewHTML + "</HTML>");
                    string sDocTitle = Dictionary.gsTranslate(oClientInfo, "Zahlungsavis");
                    // The stream is stored under the file name Report.pdf with a translated title.
                    // The id that comes back becomes the return value.
                    functionReturnValue = DocumentTools.glBin2PrivateDocument(oClientInfo, "Report.pdf", oPdfDoc.oPDFStream(), sDocTitle, "application/pdf", 0, 0, true);
                }
            }
            catch (Exception ex)
            {
                // The assignment of the result is the last statement in the try block, so the
                // method returns 0 after any exception. The full exception is logged, and only its
                // message, after a translated prefix, goes to sError.
                oClientInfo.LogSysEvent(ex.ToString());
                sError = Dictionary.gsTranslate(oClientInfo, "Es gab ein Problem bei Pdf Erzeugung:") + " " + ex.Message;
            }
            return functionReturnValue;
        }
    }
}
