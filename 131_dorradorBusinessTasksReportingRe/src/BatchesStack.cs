/*
 * Builds a paged report over reminder batches from XML parameters. It shows either one summary row
 * per batch with its entry count or, when chkDetails is set, one row per reminder entry grouped by
 * batch. The value of cboBatchState selects the source of the entries: tdReminderResults for
 * processed batches ("1"), and tdReminderSources for open batches ("0"). The body also uses
 * tdReminderSources for any other value. The same choice switches the columns, joins and date
 * filter. msGetClause supplies the shared WHERE text for the body and the page count, and the
 * header column order must stay in step with the visible SELECT fields for each mode and state.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.Reminders
{
    /// <summary>
    /// Implements IRptInterface with no fields, so each call derives everything again from
    /// oClientInfo and sParams.
    /// </summary>
    public class BatchesStack : IRptInterface
    {
        public string gsGetRptCaption(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            String sCaption = "";
            // An empty or missing chkDetails picks the summary caption and any non-empty value
            // picks the detail caption; the status text is appended only for state "0" or "1",
            // other values leave the caption ending after the status label and colon.
            if (XmlFunctions.gsGetXMLText(sParams, "chkDetails", "").bIsNullOrEmpty())
                sCaption = Dictionary.gsTranslate(oClientInfo, "Stapelprotokoll ohne Positionen");
            else
                sCaption = Dictionary.gsTranslate(oClientInfo, "Stapelprotokoll mit Positionen");
            sCaption += " - " + Dictionary.gsTranslate(oClientInfo, "Status") + ": ";
            switch (XmlFunctions.gsGetXMLText(sParams, "cboBatchState", ""))
            {
                case "0":
                    sCaption += Dictionary.gsTranslate(oClientInfo, "Offen");
                    break;
                case "1":
                    sCaption += Dictionary.gsTranslate(oClientInfo, "Verarbeitet");
                    break;
            }
            return sCaption;
        }

        public string gsGetRptInfoString(Sys.Data.ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                Recordset rs;
                // Group title for the detail view: RptGroupValue is converted with glCInt to a
                // batch id, and the BatchDesc of the row read directly for that id is returned.
                String sSQL = "SELECT BatchDesc FROM tdReminderBatches WHERE BatchID=" + Sys.Tools.DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", ""));
                rs=DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
                return rs.get_Fields("BatchDesc").sValue;
            }
            else
                return "";
        }

        // Specifies the report Header
        public clsRptHeader goGetRptHeader(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oHeader = new clsRptHeader();
            // Summary mode has two columns, matching the BatchDesc and Anzahl count selected by
            // grsGetRptBody in the same mode.
            if (XmlFunctions.gsGetXMLText(sParams, "chkDetails", "").bIsNullOrEmpty())
            {
                oHeader.gAddItem("100", "Beschreibung", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignLeft);
                oHeader.gAddItem("100", "Anzahl an Mahnungen", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignLeft);
            }
            else
            {
                // Column definition for header and details row
                // ID column(s) will be added automatically -> do not add id column here
                oHeader.gAddItem("20%", "Kundennummer", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignLeft);
                // The star width lets this column take the remaining space. The detail columns
                // follow the visible detail fields in order: customer number, address matchcode,
                // MatchcodeAdd, reminder level, currency, amount, contact matchcode, then
                // representative name and number.
                oHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignLeft);
                oHeader.gAddItem("100", "Zusatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignLeft);//Zusatz Kurzbezeichnung Kunde
                oHeader.gAddItem("30", "Mahnstufe", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignLeft);
                oHeader.gAddItem("30", "Wkz.", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignLeft);
                oHeader.gAddItem("50", "Betrag", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignRight);
                oHeader.gAddItem("100", "Ansprechpartner", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignLeft, "", 0);

                //Wenn Stapel bereits verarbeitet sind, dann weitere Spalten anzeigen
                if (XmlFunctions.gsGetXMLText(sParams, "cboBatchState", "") == "1")
                {
                    // EMail and the Gesendet column bound to SendDate, flagged as a UTC date-time,
                    // appear only for processed batches, because only the state "1" query selects
                    // EMail and SendDate from tdReminderResults.
                    oHeader.gAddItem("100", "EMail", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignLeft);
                    oHeader.gAddItem("150", "Gesendet", PublicEnums.wfEnumAligns.wfConAlignLeft, "SendDate", clsRptHeader.wfEnumRptHeaderItemFlags.wfConRptHeaderItemDateTimeUTC);
                }

                oHeader.gAddItem("100", "Vertretername", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignLeft, "", 0);
                oHeader.gAddItem("100", "Vertreternummer", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignLeft, "", 0);
            }
            oHeader.gbTranslateDescriptions(oClientInfo);
            return oHeader;
        }

        public Recordset grsGetRptBody(Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
        {
            StringBuilder sSQL = new StringBuilder();
            // Rows per page come from the reporting page size setting, which glGetRptPageCount
            // also reads, so page numbers agree between count and body.
            int iPageRows = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            if (XmlFunctions.gsGetXMLText(sParams, "chkDetails", "").bIsNullOrEmpty())
            {
                // Processed batches ("1") count their entries in tdReminderResults and every other
                // state counts tdReminderSources; the inner join leaves out batches with no
                // entries.
                switch (XmlFunctions.gsGetXMLText(sParams, "cboBatchState", ""))
                {
                    case "1":
                        sSQL.Append("SELECT tdReminderBatches.BatchDesc, Count(tdReminderResults.BatchID) AS Anzahl ");
                        sSQL.Append(" FROM tdReminderBatches INNER JOIN tdReminderResults ON tdReminderBatches.BatchID=tdReminderResults.BatchID");
                        break;

                    default:
                        sSQL.Append("SELECT tdReminderBatches.BatchDesc, Count(tdReminderSources.BatchID) AS Anzahl ");
                        sSQL.Append(" FROM tdReminderBatches INNER JOIN tdReminderSources ON tdReminderBatches.BatchID=tdReminderSources.BatchID");
                        break;
                }
                sSQL.Append(" WHERE ");
                sSQL.Append(msGetClause(oClientInfo, sParams));
                // Grouping by BatchID as well as BatchDesc keeps two batches with the same
                // description as separate rows.
                sSQL.Append(" GROUP BY tdReminderBatches.BatchDesc, tdReminderBatches.BatchID ORDER BY tdReminderBatches.BatchDesc DESC");
            }
            else
            {
                // Each detail row starts with the batch id aliased RptGroupBatchID, ahead of the
                // fields shown under the header.
                sSQL.Append("SELECT tdReminderBatches.BatchID AS RptGroupBatchID");
                switch (XmlFunctions.gsGetXMLText(sParams, "cboBatchState", ""))
                {
                    case "1":
                        sSQL.Append(",tdReminderResults.ReminderID AS EntityReminders");
                        sSQL.Append(",tdCustomers.CustomerNumber, tdAddresses.Matchcode, tdCustomers.MatchcodeAdd, tdReminderResults.ReminderLevel");
                        // Amount is the open balance plus interest and fee, e.g. SumInvoiced 100,
                        // SumPayed 30, SumInterest 2 and ReminderFee 5 give 77.
                        sSQL.Append(",tdReminderResults.CurrUnit, SumInvoiced-SumPayed+SumInterest+ReminderFee AS Amount");
                        sSQL.Append(",tdContacts.ContactID AS EntityContacts, tdContacts.Matchcode,tdReminderResults.EMail,tdReminderResults.SendDate ,ad.Matchcode AS Vertretername ,rep.RepresentativeNumber AS Vetreternummer");

                        sSQL.Append(" FROM ((tdReminderBatches");
                        sSQL.Append(" INNER JOIN tdReminderResults ON tdReminderBatches.BatchID = tdReminderResults.BatchID)");
                        sSQL.Append(" INNER JOIN tdCustomers ON tdCustomers.CustomerID=tdReminderResults.CustomerID)");
                        sSQL.Append(" INNER JOIN tdAddresses ON tdAddresses.AddressID=tdCustomers.AddressID");
                        // Contacts and representatives are left joins, so an entry without them
                        // still appears with empty columns, while the inner joins drop entries
                        // lacking a customer or address.
                        sSQL.Append(" LEFT JOIN tdContacts ON tdContacts.ContactID=tdReminderResults.ContactID");
                        //Anzeigename und Vertreternummer von Repräsentant:
                        sSQL.Append(" LEFT JOIN tdRepresentatives rep ON tdCustomers.Representative = rep.RepresentativeID");
                        sSQL.Append(" LEFT JOIN tdAddresses ad ON rep.AddressID = ad.AddressID");
                        break;

                    default:
                        sSQL.Append(",tdCustomers.CustomerNumber, tdAddresses.Matchcode,tdCustomers.MatchcodeAdd, tdReminderSources.ReminderLevel");
                        sSQL.Append(",tdReminderSources.CurrUnit, SumInvoiced-SumPayed+SumInterest+ReminderFee AS Amount");
                        sSQL.Append(",tdContacts.ContactID AS EntityContacts, tdContacts.Matchcode ,ad.Matchcode AS Vertretername ,rep.RepresentativeNumber AS Vetreternummer");

                        sSQL.Append(" FROM ((tdReminderBatches");
                        sSQL.Append(" INNER JOIN tdReminderSources ON tdReminderBatches.BatchID = tdReminderSources.BatchID)");
                        sSQL.Append(" INNER JOIN tdCustomers ON tdCustomers.CustomerID=tdReminderSources.CustomerID)");
                        sSQL.Append(" INNER JOIN tdAddresses ON tdAddresses.AddressID=tdCustomers.AddressID");
                        sSQL.Append(" LEFT JOIN tdContacts ON tdContacts.ContactID=tdReminderSources.ContactID");
                        //Anzeigename und Vertreternummer von Repräsentant:
                        sSQL.Append(" LEFT JOIN tdRepresentatives rep ON tdCustomers.Representative = rep.RepresentativeID");
                        sSQL.Append(" LEFT JOIN tdAddresses ad ON rep.AddressID = ad.AddressID");
                        break;
                }
                String sSort;
                // cboSort "2" orders by address matchcode and its addition; any other value orders
                // by customer number.
                switch (XmlFunctions.gsGetXMLText(sParams, "cboSort", ""))
                {
                    case "2":
                        sSort = "tdAddresses.Matchcode, tdCustomers.MatchcodeAdd";
                        break;
                    default:
                        sSort = "tdCustomers.CustomerNumber ";
                        break;
                }

                sSQL.Append(" WHERE ");
                sSQL.Append(msGetClause(oClientInfo, sParams));
                // Batches come newest first by creation date, then by description descending, and
                // the chosen customer sort applies only after those two keys.
                sSQL.Append(" ORDER BY tdReminderBatches.CreationDate DESC, tdReminderBatches.BatchDesc DESC, ");
                sSQL.Append(sSort);
            }

            // Only page lPage of iPageRows rows is fetched from the assembled SQL.
            return DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, iPageRows, sSQL.ToString());
        }

        public clsRptFooter goGetRptFooter(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            // No report footer is produced.
            return null;
        }

        public int glGetRptPageCount(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int iPageSize;
            int iEntries;
            String sSQL = "";
            iPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // Summary mode counts matching rows of tdReminderBatches alone; detail mode counts the
            // joined entry rows with the same join the body uses for that state.
            if (XmlFunctions.gsGetXMLText(sParams, "chkDetails", "").bIsNullOrEmpty())
                iEntries = DataMethods.glGetDBCount(oClientInfo, "tdReminderBatches", msGetClause(oClientInfo, sParams), "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            else
            {
                switch (XmlFunctions.gsGetXMLText(sParams, "cboBatchState", ""))
                {
                    case "0":
                        sSQL = "SELECT Count(tdReminderBatches.BatchID) AS Anzahl FROM tdReminderBatches INNER JOIN tdReminderSources ON tdReminderBatches.BatchID = tdReminderSources.BatchID";
                        break;

                    case "1":
                        sSQL = "SELECT Count(tdReminderBatches.BatchID) AS Anzahl FROM tdReminderBatches INNER JOIN tdReminderResults ON tdReminderBatches.BatchID = tdReminderResults.BatchID";
                        break;
                }
                // The count uses the same msGetClause text as the body, so both apply one filter.
                sSQL += " WHERE " + msGetClause(oClientInfo, sParams);
                Recordset rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
                iEntries = rs.get_Fields("Anzahl").lValue;
            }
            // Pages are the count divided by page size, rounded up: 45 entries at 20 per page give
            // (44/20)+1 = 3, 40 entries give 2, and no entries give 0 pages.
            if (iEntries > 0)
                return ((iEntries - 1) / iPageSize) + 1;
            else
                return 0;
        }

        // Specifies the group footers rows
        // GroupHeader is inserted automatically before each group
        public clsRptFooter goGetRptGroupFooter(Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // No group footer is produced for the batch groups.
            return null;
        }

        /// <summary>
        /// Builds the WHERE text shared by grsGetRptBody and glGetRptPageCount, adding one
        /// condition at a time with gsClauseAnd; an empty parameter adds nothing.
        /// </summary>
        private string msGetClause(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            String sClause = "";
            string sCreator;
            string sDateFrom;
            string sDateTo;
            string sDateField = "";

            sCreator = XmlFunctions.gsGetXMLText(sParams, "cboCreatorName", "");
            // The creator name is quoted through gsStr2Sql before it is compared with the batch
            // user name.
            if (sCreator.bIsNotNullOrEmpty())
                sClause = sClause.gsClauseAnd("tdReminderBatches.UserName = " + sCreator.gsStr2Sql());

            // State "0" keeps unprocessed batches (no ProcessDate) and filters dates on
            // CreationDate; state "1" keeps processed batches and filters dates on ProcessDate.
            switch (XmlFunctions.gsGetXMLText(sParams, "cboBatchState", ""))
            {
                case "0":
                    sClause = sClause.gsClauseAnd("tdReminderBatches.ProcessDate Is Null");
                    sDateField = "tdReminderBatches.CreationDate";
                    // In detail mode open batches keep only entries flagged CreateReminder=-1; the
                    // column is unqualified, and tdReminderSources is the entry table joined in
                    // that case.
                    if (XmlFunctions.gsGetXMLText(sParams, "chkDetails", "").bIsNotNullOrEmpty())
                        sClause = sClause.gsClauseAnd("CreateReminder=-1");
                    break;

                case "1":
                    sClause = sClause.gsClauseAnd("tdReminderBatches.ProcessDate Is Not Null");
                    sDateField = "tdReminderBatches.ProcessDate";
                    break;
            }

            //richtigen Mahnstapel filtern:
            if (XmlFunctions.gsGetXMLText(sParams, "txtReminderBatchesDescExt", "").bIsNotNullOrEmpty())
                sClause = sClause.gsClauseAnd("tdReminderBatches.BatchId = " + Sys.Tools.DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtReminderBatchesDesc", "")));

            sDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");
            sDateTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");

            // Each date bound is added only when IsDate accepts the text, formatted by gsDate2Sql,
            // and both bounds are inclusive.
            if (Sys.Tools.DataTypeFunctions.IsDate(sDateFrom))
                sClause = sClause.gsClauseAnd(sDateField + ">=" + sDateFrom.gsDate2Sql());
            if (Sys.Tools.DataTypeFunctions.IsDate(sDateTo))
                sClause = sClause.gsClauseAnd(sDateField + "<=" + sDateTo.gsDate2Sql());

            // The entity permission clause for ReminderBatches is always appended, after all user
            // filters.
            sClause = sClause.gsClauseAnd(Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "ReminderBatches"));

            return sClause;
        }
    }
}
