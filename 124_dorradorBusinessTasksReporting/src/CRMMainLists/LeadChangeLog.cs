/*
 * Builds a paged HTML report of leads whose data, change log, transfers or sales contacts fall in
 * an optional date range taken from the XML parameters, limited by address permissions.
 * msGetTables and msGetClause give the same FROM and WHERE text to glGetRptPageCount, which counts
 * rows to size the pages, and to grsGetRptBody, which fetches one page and fills each row's
 * ShowContent with HTML. That HTML comes from the lead's own columns plus three queries per lead.
 * The lRecordNumber field ties grsGetRptBody to gsGetRptInfoString: the body call seeds it with
 * the page offset and each group title call increments it, so titles must be asked for after the
 * body of the same page. Caption and header add the date range and today's date.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Permissions;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.CRMMainLists
{
    /// <summary>
    /// Report implementation driven through IRptInterface: one report group per lead, keyed by
    /// LeadID in RptGroupValue, with the lead's whole block of HTML in ShowContent.
    /// </summary>
    public class LeadChangeLog : IRptInterface
    {
        /// <summary>
        /// Running number shown in group titles. grsGetRptBody sets it to the number of records
        /// before the current page, and gsGetRptInfoString adds one per title. It is instance
        /// state, so numbering is only consistent while one instance serves the pages in
        /// body-then-titles order.
        /// </summary>
        private int lRecordNumber;

        //  *************************************************************************
        //  Function:           gsGetRptCaption
        //
        //  Parameters:         [IN] ClientInfo oClientInfo
        //                      [IN] sParams
        //  Return:             String Report Title
        //  Description:        Report Caption
        //  *************************************************************************

        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string RetVal;
            DateTime dtDateFrom;
            DateTime dtDateTo;
            // Both bounds are read from the same parameter names that grsGetRptBody and
            // msGetClause use, so the caption describes the same range that filters the data.
            dtDateFrom = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", ""));
            dtDateTo = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sParams, "txtDateTo", ""));
            // Each part of the range is appended only when that bound parses as a date, so the
            // caption can show neither bound, one, or both. Example: only txtDateTo set to a date
            // gives the translated title, then the translated "bis", then that date.
            RetVal = Dictionary.gsTranslate(oClientInfo, "Leadänderungsprotokoll");
            if ( DataTypeFunctions.gbDate(dtDateFrom) )
            {
                RetVal = RetVal + " " + Dictionary.gsTranslate(oClientInfo, "von") + " " + dtDateFrom.ToShortDateString();
            }
            if ( DataTypeFunctions.gbDate(dtDateTo) )
            {
                RetVal = RetVal + " " + Dictionary.gsTranslate(oClientInfo, "bis") + " " + dtDateTo.ToShortDateString();
            }
            return RetVal;
        }	// gsGetRptCaption

        //  *************************************************************************
        //  Function:           gsGetRptInfoString
        //
        //  Parameters:         [IN] ClientInfo oClientInfo
        //                      [IN] sParams
        //                      [IN] nInfoString
        //  Return:             String with infostring
        //  Description:        Report returns infostring for all groups with custom controls
        //  *************************************************************************

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // Only the group title info string is produced; any other requested kind gets an empty
            // string.
            if (nInfoString == PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                int nLeadID;
                string sResult;
                string sLeadDesc;
                string sLeadNumber;
                // RptGroupValue holds the group value of the current row, which grsGetRptBody
                // selects as l.LeadID. It is converted to an int and used to look up the lead's
                // description and number.
                nLeadID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", ""));
                // Two separate single-value lookups on tdLeads, one for the description and one
                // for the number, both filtered by the same LeadID.
                sLeadDesc = DataMethods.gsGetDBValue(oClientInfo, "LeadDesc", "tdLeads", "LeadID=" + nLeadID, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                sLeadNumber = DataMethods.gsGetDBValue(oClientInfo, "LeadNumber", "tdLeads", "LeadID=" + nLeadID, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                // Incremented before use, so the first title on a page shows the page offset plus
                // one. Example: page 3 with a page size of 20 seeds 40, so titles read (41), (42)
                // and so on.
                lRecordNumber++;
                // Two line breaks come first to space each lead's block from the one before. The
                // title shows number, lead number and description.
                sResult = "<br><br>(" + lRecordNumber + ") " + sLeadNumber + ", " + sLeadDesc;
                return sResult;
            }
            return "";
        }	// gsGetRptInfoString

        //  *************************************************************************
        //  Function:           goGetRptHeader
        //
        //  Parameters:         [IN] ClientInfo oClientInfo
        //  Return:             clsRptHeader Report header
        //  Description:        Report date in report header
        //  *************************************************************************

        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader RetVal;
            string sReportDate;
            // The placeholder $1 is replaced only after translation, so any translated text that
            // keeps $1 gets the date inserted wherever the language puts it.
            sReportDate = Dictionary.gsTranslate(oClientInfo, "Leaddaten Stand $1");
            sReportDate = StringFunctions.Replace(sReportDate, "$1", System.DateTime.Today.ToShortDateString());
            RetVal = new clsRptHeader();
            // A single left-aligned header item under the key "*" carries the "as of" date. It
            // uses today's date, not the report's date range.
            RetVal.gAddItem("*", sReportDate, PublicEnums.wfEnumAligns.wfAlignLeft);
            return RetVal;
        }	// goGetRptHeader

        //  *************************************************************************
        //  Function:           grsGetRptBody
        //
        //  Parameters:         [IN] ClientInfo oClientInfo
        //                      [IN] sParams
        //                      [IN] lPage Pagenumber (get only the records of this page)
        //  Return:             Recordset with group value and content (ShowContent)
        //  Description:        Get data for the report page.
        //  *************************************************************************

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            int PageSize;
            Recordset rs;
            Recordset rs2;
            string sField;
            string sClause;
            string sOrder;
            FastString sStr;
            string[] asLanguage;
            string[] asContactResults;
            int LeadID;
            int AddressID;
            int LeadResult;
            DateTime dtDateFrom;
            DateTime dtDateTo;

            // The same date bounds as in msGetClause, read again here to filter the per-lead
            // subqueries so they match the range used to select the leads.
            dtDateFrom = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", ""));
            dtDateTo = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sParams, "txtDateTo", ""));

            // The same reporting page size is read in glGetRptPageCount, so the page count and the
            // rows fetched per page agree.
            PageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // Pages below 1 start numbering at zero. Otherwise the offset is the count of records
            // on earlier pages, for example page 2 with size 25 gives 25.
            if ( lPage < 1 )
            {
                lRecordNumber = 0;
            }
            else
            {
                lRecordNumber = (lPage - 1) * System.Convert.ToInt32(PageSize);
            }

            //***** Records for this Page
            // Die Gruppenfelder ObjectID (=RptGroupValue) und ShowContent im RecordSet
            // zusammen mit dem restlichen Inhalt zurückliefern 
            // -> Gruppenfelder müssen als erstes abgefragt werden!!!
            sField = "l.LeadID as RptGroupValue, '' AS ShowContent";
            // weitere Felder für Inhalt abfragen mit "as hidden..."
            // Namenskonvention: hidden gefolgt von Datenbankfeldnamen
            sField = sField + ",l.LeadID as hiddenLeadID, l.AddressID as hiddenAddressID ,a.Matchcode as hiddenMatchcode, a.Name1 as hiddenName1, a.Street as hiddenStreet ,a.Country as hiddenCountry, a.PostalCode as hiddenPostalCode, a.City as hiddenCity";
            // All contact-date, status and assignment columns come from aliases joined in
            // msGetTables (l, a, ls, lt, pa1, pa2, du, ra, opp, coa). Renaming an alias there
            // breaks these column expressions.
            sField = sField + ",l.FirstContactDate as hiddenFirstContactDate, l.LastContactDate as hiddenLastContactDate, l.NextDueDate as hiddenNextDueDate";
            sField = sField + ",l.Result as hiddenResult, lt.StateDesc as hiddenStateDesc, l.Priority as hiddenPriority";
            sField = sField + ",ls.SourceDesc as hiddenSourceDesc, pa1.Matchcode as hiddenPartner, pa2.Matchcode as hiddenSenderPartner";
            sField = sField + ",du.UserName as hiddenUserName, ra.Matchcode as hiddenRepresentative, opp.OpportunityDesc as hiddenOpportunity";
            sField = sField + ",l.LostReasonText as hiddenLostReasonText, coa.Matchcode as hiddenLostCompetitor, l.LostCompetitorText as hiddenLostCompetitorText";
            sField = sField + ",l.MemoText as hiddenMemoText";

            // The clause is built once for the page query. sClause is reused further down for
            // subqueries only after this page has been fetched.
            sClause = msGetClause(oClientInfo, sParams);
            sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            // The sort text from cboOrder is kept only if it has nothing but word characters,
            // dots, whitespace, commas and square brackets; anything else empties it, so the page
            // is fetched without an explicit order.
            if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^[\w\.\s,\[\]]*$")) sOrder = "";

            // Labels are used by position further down: 0 to 15 label the lead detail cells, 16
            // heads the transfer table, 17 the contacts table, 18 to 20 the change table's header
            // cells. Reordering this array shifts every label.
            asLanguage = new string[] { "Erster Kontakt", "Letzter Kontakt", "Nächster Kontakt", "Priorität", "Ergebnis", "Status", "Leadherkunft", "Angelegt von", "Lead von", "Bearbeiter", "Vertreter", "Auftragschance", "Verlustgrund", "Verlust an", "Mitbewerbertext", "Kommentar", "Partnerübermittlung", "Kontakte", "Änderungen", "Alt", "Neu" };
            Dictionary.gbTranslateArray(oClientInfo, ref asLanguage);
            // Result texts indexed 0 to 3. Both the lead's current result and the logged old and
            // new result values are mapped onto these four indexes.
            asContactResults = new string[] { "Offen", "Gewonnen", "Verloren", "Abgelaufen" };
            Dictionary.gbTranslateArray(oClientInfo, ref asContactResults);

            // Fetches only the rows of the requested page, using the same tables and clause that
            // glGetRptPageCount counts.
            rs = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, System.Convert.ToInt32(PageSize), sField, msGetTables(oClientInfo, sParams), sClause, "", sOrder, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // For each lead row, every section is appended to one FastString, and the result is
            // written back into that row's ShowContent before moving on.
            while ( !rs.EOF )
            {
                LeadID = rs["hiddenLeadID"].lValue;
                AddressID = rs["hiddenAddressID"].lValue;
                sStr = new FastString();
                // The first line joins address matchcode, street, and country with postal code and
                // city, separated by dashes.
                sStr.bAppend(rs["hiddenMatchcode"].sValue + " - ");
                sStr.bAppend(rs["hiddenStreet"].sValue + " - ");
                sStr.bAppend(rs["hiddenCountry"].sValue + " " + rs["hiddenPostalCode"].sValue + " " + rs["hiddenCity"].sValue + "<br><br>");
                sStr.bAppend("<table width=\"100%\">" + StringFunctions.vbCrLf());
                sStr.bAppend("<tr>" + StringFunctions.vbCrLf());
                // First contact is formatted as a short date from the date value. Last contact and
                // next due date are shown as their raw string values.
                sStr.bAppend("<td style=\"background-Color:#EEE;\">" + asLanguage[0] + "</td><td>" + rs["hiddenFirstContactDate"].dtValue.ToShortDateString() + "</td>");
                sStr.bAppend("<td style=\"background-Color:#EEE;\">" + asLanguage[1] + "</td><td>" + rs["hiddenLastContactDate"].sValue + "</td>");
                sStr.bAppend("<td style=\"background-Color:#EEE;\">" + asLanguage[2] + "</td><td>" + rs["hiddenNextDueDate"].sValue + "</td>");
                sStr.bAppend("</tr>" + StringFunctions.vbCrLf());
                // Clamps the stored result to a valid index of asContactResults: 0, 1 and 2 map
                // directly, and any other value, negative or larger, falls to 3.
                switch (rs["hiddenResult"].lValue)
                {
                    case 0:
                        LeadResult = 0;
                        break;
                    case 1:
                        LeadResult = 1;
                        break;
                    case 2:
                        LeadResult = 2;
                        break;
                    default:
                        LeadResult = 3;
                        break;
                }
                sStr.bAppend("<tr>" + StringFunctions.vbCrLf());
                sStr.bAppend("<td style=\"background-Color:#EEE;\">" + asLanguage[3] + "</td><td>" + rs["hiddenPriority"].sValue + "</td>");
                sStr.bAppend("<td style=\"background-Color:#EEE;\">" + asLanguage[4] + "</td><td>" + asContactResults[LeadResult] + "</td>");
                sStr.bAppend("<td style=\"background-Color:#EEE;\">" + asLanguage[5] + "</td><td>" + rs["hiddenStateDesc"].sValue + "</td>");
                sStr.bAppend("</tr>" + StringFunctions.vbCrLf());

                sStr.bAppend("<tr>" + StringFunctions.vbCrLf());
                sStr.bAppend("<td style=\"background-Color:#EEE;\">" + asLanguage[6] + "</td><td>" + rs["hiddenSourceDesc"].sValue + "</td>");
                sStr.bAppend("<td style=\"background-Color:#EEE;\">" + asLanguage[7] + "</td><td>" + rs["hiddenPartner"].sValue + "</td>");
                sStr.bAppend("<td style=\"background-Color:#EEE;\">" + asLanguage[8] + "</td><td>" + rs["hiddenSenderPartner"].sValue + "</td>");
                sStr.bAppend("</tr>" + StringFunctions.vbCrLf());
                sStr.bAppend("<tr>" + StringFunctions.vbCrLf());
                sStr.bAppend("<td style=\"background-Color:#EEE;\">" + asLanguage[9] + "</td><td>" + rs["hiddenUserName"].sValue + "</td>");
                sStr.bAppend("<td style=\"background-Color:#EEE;\">" + asLanguage[10] + "</td><td>" + rs["hiddenRepresentative"].sValue + "</td>");
                sStr.bAppend("<td style=\"background-Color:#EEE;\">" + asLanguage[11] + "</td><td>" + rs["hiddenOpportunity"].sValue + "</td>");
                sStr.bAppend("</tr>" + StringFunctions.vbCrLf());
                sStr.bAppend("<tr>" + StringFunctions.vbCrLf());
                // The lost reason, lost competitor text and memo text are HTML-encoded before
                // insertion.
                sStr.bAppend("<td style=\"background-Color:#EEE;\">" + asLanguage[12] + "</td><td>" + System.Net.WebUtility.HtmlEncode(rs["hiddenLostReasonText"].sValue) + "</td>");
                sStr.bAppend("<td style=\"background-Color:#EEE;\">" + asLanguage[13] + "</td><td>" + rs["hiddenLostCompetitor"].sValue + "</td>");
                sStr.bAppend("<td style=\"background-Color:#EEE;\">" + asLanguage[14] + "</td><td>" + System.Net.WebUtility.HtmlEncode(rs["hiddenLostCompetitorText"].sValue) + "</td>");
                sStr.bAppend("</tr>" + StringFunctions.vbCrLf());
                sStr.bAppend("<tr>" + StringFunctions.vbCrLf());
                // The memo cell spans the five remaining columns of the three-pair rows above, so
                // it fills the full width.
                sStr.bAppend("<td style=\"background-Color:#EEE;\">" + asLanguage[15] + "</td><td colspan=\"5\">" + System.Net.WebUtility.HtmlEncode(rs["hiddenMemoText"].sValue) + "</td>");
                sStr.bAppend("</tr>" + StringFunctions.vbCrLf());
                sStr.bAppend("</table>" + StringFunctions.vbCrLf());
                // All transfers of the lead, with partner matchcode and transfer state text,
                // ordered by TransferDate. No date filter applies here, so transfers outside the
                // report range are listed too.
                rs2 = DataMethods.grsGetDBRecordset(oClientInfo, "lt.TransferDate,a.Matchcode,lts.StateDesc", "tdLeadTransfers lt LEFT JOIN tdPartners p ON lt.PartnerID=p.PartnerID " +
                                                    " LEFT JOIN tdAddresses a ON p.AddressID=a.AddressID LEFT JOIN tdLeadTransferStates lts ON lt.TransferState=lts.StateID", "LeadID=" + LeadID, "", "TransferDate", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // The transfer table, including its heading, is written only when at least one
                // transfer exists.
                if ( !rs2.EOF )
                {
                    sStr.bAppend("<br>");
                    sStr.bAppend("<table>" + StringFunctions.vbCrLf());
                    sStr.bAppend("<tr>" + StringFunctions.vbCrLf());
                    sStr.bAppend("<td colspan=\"3\" style=\"background-Color:#EEE;\">" + asLanguage[16] + "</td>");
                    sStr.bAppend("</tr>" + StringFunctions.vbCrLf());
                    while ( !rs2.EOF )
                    {
                        sStr.bAppend("<tr>" + StringFunctions.vbCrLf());
                        sStr.bAppend("<td>" + rs2["TransferDate"].dtValue.ToShortDateString() + "</td>");
                        sStr.bAppend("<td>" + rs2["Matchcode"].sValue + "</td>");
                        sStr.bAppend("<td>" + rs2["StateDesc"].sValue + "</td>");
                        sStr.bAppend("</tr>" + StringFunctions.vbCrLf());
                        rs2.MoveNext();
                    }
                    sStr.bAppend("</table>" + StringFunctions.vbCrLf());
                }

                // Change log entries are selected by EntityID 13000 and the lead's id as RecordID,
                // the same pair used in the EXISTS test in msGetClause.
                sClause = "l.EntityID=13000 AND l.RecordID=" + LeadID;
                if ( DataTypeFunctions.gbDate(dtDateFrom) )
                {
                    sClause = sClause.gsClauseAnd("l.ChangeDate>=" + dtDateFrom.gs2Sql());
                }
                if ( DataTypeFunctions.gbDate(dtDateTo) )
                {
                    // The upper bound is exclusive of the following day, so the whole last day is
                    // included. Example: an end date of the 5th keeps changes dated any time on
                    // the 5th because they are before midnight of the 6th.
                    sClause = sClause.gsClauseAnd("l.ChangeDate<" + dtDateTo.AddDays(1).gs2Sql());
                }
                // Joining tsChangeLogValues yields one row per changed field, so one change event
                // can give several rows with the same date and user. They are ordered by
                // ChangeDate.
                rs2 = DataMethods.grsGetDBRecordset(oClientInfo, "l.ChangeDate,du.UserName, lv.FieldName, lv.ValueOld, lv.ValueNew", "tsChangeLog l LEFT JOIN tsChangeLogValues lv ON l.LogID=lv.LogID LEFT JOIN tsDatabaseUsers du ON l.UserName=du.UserInitials", sClause, "", "l.ChangeDate", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                if ( !rs2.EOF )
                {
                    sStr.bAppend("<br>");
                    sStr.bAppend("<table>" + StringFunctions.vbCrLf());
                    sStr.bAppend("<tr>" + StringFunctions.vbCrLf());
                    sStr.bAppend("<td colspan=\"3\" style=\"background-Color:#EEE;\">" + asLanguage[18] + "</td>");
                    sStr.bAppend("<td style=\"background-Color:#EEE;\">" + asLanguage[19] + "</td>");
                    sStr.bAppend("<td style=\"background-Color:#EEE;\">" + asLanguage[20] + "</td>");
                    sStr.bAppend("</tr>" + StringFunctions.vbCrLf());
                    while ( !rs2.EOF )
                    {
                        string sFieldName, sValueOld, sValueNew;
                        sFieldName = rs2["FieldName"].sValue;
                        sValueOld = rs2["ValueOld"].sValue;
                        sValueNew = rs2["ValueNew"].sValue;

                        // The field name is compared in lower case, so "Result" and "result" both
                        // get their numeric codes turned into result texts.
                        if ( StringFunctions.LCase(sFieldName) == "result" )
                        {
                            switch (sValueOld)
                            {
                                // An empty logged value is treated like 0, the first result text.
                                // Any value other than "", "0", "1" or "2" maps to the last text,
                                // so the array index is always in range.
                                case "":
                                case "0":
                                    sValueOld = asContactResults[0];
                                    break;
                                case "1":
                                    sValueOld = asContactResults[1];
                                    break;
                                case "2":
                                    sValueOld = asContactResults[2];
                                    break;
                                default:
                                    sValueOld = asContactResults[3];
                                    break;
                            }
                            switch (sValueNew)
                            {
                                case "":
                                case "0":
                                    sValueNew = asContactResults[0];
                                    break;
                                case "1":
                                    sValueNew = asContactResults[1];
                                    break;
                                case "2":
                                    sValueNew = asContactResults[2];
                                    break;
                                default:
                                    sValueNew = asContactResults[3];
                                    break;
                            }
                        }
                        else if ( StringFunctions.LCase(sFieldName) == "leadstate" )
                        {
                            // Lead state values are logged as ids and shown as the entity's
                            // description instead. This happens before the field name is replaced
                            // by its display name below, since the comparison needs the raw name.
                            sValueOld = Entities.gsGetEntityDesc(oClientInfo, "LeadStates", sValueOld, 1);
                            sValueNew = Entities.gsGetEntityDesc(oClientInfo, "LeadStates", sValueNew, 1);
                        }
                        // The raw column name is swapped for its display description, looked up
                        // against the tdLeads table.
                        sFieldName = Dictionary.gsGetDBFieldDescription(oClientInfo, sFieldName, "", "tdLeads");

                        sStr.bAppend("<tr>" + StringFunctions.vbCrLf());
                        sStr.bAppend("<td>" + rs2["ChangeDate"].sValue + "</td>");
                        sStr.bAppend("<td>" + rs2["UserName"].sValue + "</td>");
                        sStr.bAppend("<td>" + sFieldName + "</td>");
                        // Old and new values are HTML-encoded after any result or state mapping,
                        // so translated texts are encoded as well.
                        sStr.bAppend("<td>" + System.Net.WebUtility.HtmlEncode(sValueOld) + "</td>");
                        sStr.bAppend("<td>" + System.Net.WebUtility.HtmlEncode(sValueNew) + "</td>");
                        sStr.bAppend("</tr>" + StringFunctions.vbCrLf());
                        rs2.MoveNext();
                    }
                    sStr.bAppend("</table>" + StringFunctions.vbCrLf());
                }

                // Contacts are matched by the lead's address, not by the lead, so every sales
                // contact of that address is a candidate.
                sClause = "AddressID=" + AddressID;
                if ( DataTypeFunctions.gbDate(dtDateFrom) )
                {
                    // Each bound accepts a contact if either its ContactDate or its CreationDate
                    // satisfies it. The two bounds are checked separately, so one date can meet
                    // the lower bound and the other date the upper bound.
                    sClause = sClause.gsClauseAnd("(ContactDate>=" + dtDateFrom.gs2Sql() + " OR CreationDate>=" + dtDateFrom.gs2Sql() + ")");
                }
                if ( DataTypeFunctions.gbDate(dtDateTo) )
                {
                    sClause = sClause.gsClauseAnd("(ContactDate<" + dtDateTo.AddDays(1).gs2Sql() + " OR CreationDate<" + dtDateTo.AddDays(1).gs2Sql() + ")");
                }
                // Ordered by ContactDate, then by ContactID, which gives a fixed order for
                // contacts on the same date.
                rs2 = DataMethods.grsGetDBRecordset(oClientInfo, "ContactDate,ContactDesc,ContactDescText", 
                            "tdSalesContacts", sClause, "", "ContactDate,ContactID", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                if ( !rs2.EOF )
                {
                    sStr.bAppend("<br>");
                    sStr.bAppend("<table>" + StringFunctions.vbCrLf());
                    sStr.bAppend("<tr>" + StringFunctions.vbCrLf());
                    sStr.bAppend("<td colspan=\"3\" style=\"background-Color:#EEE;\">" + asLanguage[17] + "</td>");
                    sStr.bAppend("</tr>" + StringFunctions.vbCrLf());
                    while ( !rs2.EOF )
                    {
                        sStr.bAppend("<tr>" + StringFunctions.vbCrLf());
                        sStr.bAppend("<td>" + rs2["ContactDate"].dtValue.ToShortDateString() + "</td>");
                        sStr.bAppend("<td>" + rs2["ContactDesc"].sValue + "</td>");
                        sStr.bAppend("</tr>" + StringFunctions.vbCrLf());
                        sStr.bAppend("<tr>" + StringFunctions.vbCrLf());
                        // Each contact takes two rows: date and description first, then its longer
                        // text indented under the description column.
                        sStr.bAppend("<td></td><td>" + rs2["ContactDescText"].sValue + "</td>");
                        sStr.bAppend("</tr>" + StringFunctions.vbCrLf());
                        rs2.MoveNext();
                    }
                    sStr.bAppend("</table>" + StringFunctions.vbCrLf());
                }

                sStr.bAppend("<br>");
                // The built HTML goes into the group's ShowContent column on the page recordset
                // itself, and that recordset is what the method returns.
                rs["ShowContent"].Value = sStr.sString;
                rs.MoveNext();
            }
            // Rewinds the recordset after the fill loop so the caller reads the page from its
            // first row.
            rs.MoveFirst();
            return rs;
        }	// grsGetRptBody

        //  *************************************************************************
        //  Function:           glGetRptPageCount
        //
        //  Parameters:         [IN] ClientInfo oClientInfo
        //                      [IN] sParams
        //                      [IN] sInfoText Infotext at the end of the report (result)
        //  Return:             Number of pages in report
        //  Description:        Calculate number of pages.
        //  *************************************************************************

        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int RetVal;
            int PageSize;
            string sClause;

            sClause = msGetClause(oClientInfo, sParams);
            // Counts rows over the same joins and clause as the body query, so the number of pages
            // matches what grsGetRptBody pages through.
            RetVal = DataMethods.glGetDBCount(oClientInfo, msGetTables(oClientInfo, sParams), sClause, "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // When no rows are found, 0 is returned as the page count without reading the page
            // size.
            if ( RetVal > 0 )
            {
                PageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // Integer ceiling division. Example: 45 rows with page size 20 gives (44 / 20) + 1
                // = 3 pages; exactly 40 rows gives (39 / 20) + 1 = 2.
                RetVal = (RetVal - 1) / System.Convert.ToInt32(PageSize) + 1;
            }
            return RetVal;
        }	// glGetRptPageCount

        //  *************************************************************************
        //  Function:           goGetRptFooter
        //
        //  Parameters:         [IN] ClientInfo oClientInfo
        //                      [IN] sParams
        //                      [IN/OUT] sRepeatParam
        //  Return:             clsRptFooter class for easier building
        //  Description:        Build the report footer.
        //                      If sRepeatParam is set then function is called again
        //                      This can be used to build more than one line or temporary
        //                      tables or something like that.
        //                      In second call sRepeatParam can be read to detect recall
        //  *************************************************************************

        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            // Returns null on every call and never sets sRepeatParam, so no report footer is
            // built.
            return null;
        }	// goGetRptFooter

        //  *************************************************************************
        //  Function:           goGetRptGroupFooter
        //
        //  Parameters:         [IN] ClientInfo oClientInfo
        //                      [IN] sParams
        //                      [IN] vntGroupValue value of current group
        //  Return:             clsRptFooter class for easier building
        //  Description:        Build an footer every time a group ends
        //  *************************************************************************

        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // Returns null for every group, so no group footer is built.
            return null;
        }	// goGetRptGroupFooter

        //  *************************************************************************
        //  Function:           msGetTables
        //
        //  Parameters:         [IN] ClientInfo oClientInfo
        //                      [IN] sParams
        //  Return:             String List with used tables
        //  Description:        Tables used in calls to RecordsetPage and PageCount
        //  *************************************************************************

        string msGetTables(ClientInfo oClientInfo, string sParams)
        {
            string RetVal = "";
            // The aliases defined here (l, a, ls, du, lt, pa1, pa2, ra, opp, coa) are what the
            // field list in grsGetRptBody and the clause from msGetClause refer to. The address is
            // an INNER JOIN, so leads without a matching address row are left out; all other joins
            // are LEFT, so missing partners, states and similar yield empty columns.
            RetVal = "tdLeads l " +
                    " INNER JOIN tdAddresses a ON l.AddressID=a.AddressID " +
                    " LEFT JOIN tdLeadSources ls ON l.LeadSource=ls.SourceID" +
                    " LEFT JOIN tsDatabaseUsers du ON l.UserName=du.UserInitials" +
                    " LEFT JOIN tdLeadStates lt ON l.LeadState=lt.StateID" +
                    " LEFT JOIN tdPartners p1 ON l.PartnerID=p1.PartnerID " +
                    " LEFT JOIN tdAddresses pa1 ON p1.AddressID=pa1.AddressID " +
                    " LEFT JOIN tdPartners p2 ON l.SenderPartnerID=p2.PartnerID " +
                    " LEFT JOIN tdAddresses pa2 ON p2.AddressID=pa2.AddressID " +
                    " LEFT JOIN tdRepresentatives r ON l.RepresentativeID=r.RepresentativeID " +
                    " LEFT JOIN tdAddresses ra ON r.AddressID=ra.AddressID" +
                    " LEFT JOIN tdSalesOpportunities opp ON l.OpportunityID=opp.OpportunityID " +
                    " LEFT JOIN tdCompetitors co ON l.LostCompetitorID=co.CompetitorID " +
                    " LEFT JOIN tdAddresses coa ON co.AddressID=coa.AddressID ";
            return RetVal;
        }	// msGetTables

        //  *************************************************************************
        //  Function:           msGetClause
        //
        //  Parameters:         [IN] ClientInfo oClientInfo
        //                      [IN] sParams
        //  Return:             String for creation of Clause based on parameters
        //  Description:        Filter by date range and address permissions for
        //                      calls to RecordsetPage and PageCount
        //  *************************************************************************

        string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            // Builds up to five date alternatives joined with OR, wraps them in parentheses, then
            // ANDs on the address permission clause. With no valid dates, only the permission
            // clause remains, and if that is empty too the result is an empty string.
            string RetVal;
            DateTime dtDateFrom;
            DateTime dtDateTo;
            string sSQL;

            RetVal = "";
            dtDateFrom = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", ""));
            dtDateTo = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sParams, "txtDateTo", ""));

            sSQL = "";
            // Alternative one is a lead whose own ChangeDate falls in the range. Each bound is
            // added only if it parsed as a date, so an open-ended range works on either side.
            if ( DataTypeFunctions.gbDate(dtDateFrom) )
            {
                sSQL = "l.ChangeDate>=" + dtDateFrom.gs2Sql();
            }
            if ( DataTypeFunctions.gbDate(dtDateTo) )
            {
                sSQL = sSQL.gsClauseAnd("l.ChangeDate<" + dtDateTo.AddDays(1).gs2Sql());
            }
            if ( sSQL.bIsNotNullOrEmpty() )
            {
                sSQL = "(" + sSQL + ")";
                if ( RetVal.bIsNotNullOrEmpty() )
                {
                    RetVal = RetVal + " OR " + sSQL;
                }
                else
                {
                    RetVal = sSQL;
                }
            }

            sSQL = "";
            // Alternative two is a lead created within the range.
            if ( DataTypeFunctions.gbDate(dtDateFrom) )
            {
                sSQL = "l.CreationDate>=" + dtDateFrom.gs2Sql();
            }
            if ( DataTypeFunctions.gbDate(dtDateTo) )
            {
                sSQL = sSQL.gsClauseAnd("l.CreationDate<" + dtDateTo.AddDays(1).gs2Sql());
            }
            if ( sSQL.bIsNotNullOrEmpty() )
            {
                sSQL = "(" + sSQL + ")";
                if ( RetVal.bIsNotNullOrEmpty() )
                {
                    RetVal = RetVal + " OR " + sSQL;
                }
                else
                {
                    RetVal = sSQL;
                }
            }

            sSQL = "";
            if ( DataTypeFunctions.gbDate(dtDateFrom) )
            {
                // Alternative three is a lead with any change log entry in the range. The alias cl
                // keeps this subquery's ChangeDate apart from l.ChangeDate.
                sSQL = "cl.ChangeDate>=" + dtDateFrom.gs2Sql();
            }
            if ( DataTypeFunctions.gbDate(dtDateTo) )
            {
                sSQL = sSQL.gsClauseAnd("cl.ChangeDate<" + dtDateTo.AddDays(1).gs2Sql());
            }
            if ( sSQL.bIsNotNullOrEmpty() )
            {
                sSQL = "EXISTS(SELECT LogID FROM tsChangeLog cl WHERE cl.EntityID=13000 AND cl.RecordID=l.LeadID AND " + sSQL + ")";
                if ( RetVal.bIsNotNullOrEmpty() )
                {
                    RetVal = RetVal + " OR " + sSQL;
                }
                else
                {
                    RetVal = sSQL;
                }
            }

            sSQL = "";
            if ( DataTypeFunctions.gbDate(dtDateFrom) )
            {
                // Alternative four is a lead with any transfer dated within the range.
                sSQL = "lt2.TransferDate>=" + dtDateFrom.gs2Sql();
            }
            if ( DataTypeFunctions.gbDate(dtDateTo) )
            {
                sSQL = sSQL.gsClauseAnd("lt2.TransferDate<" + dtDateTo.AddDays(1).gs2Sql());
            }
            if ( sSQL.bIsNotNullOrEmpty() )
            {
                sSQL = "EXISTS(SELECT LeadID FROM tdLeadTransfers lt2 WHERE lt2.LeadID=l.LeadID AND " + sSQL + ")";
                if ( RetVal.bIsNotNullOrEmpty() )
                {
                    RetVal = RetVal + " OR " + sSQL;
                }
                else
                {
                    RetVal = sSQL;
                }
            }

            sSQL = "";
            if ( DataTypeFunctions.gbDate(dtDateFrom) )
            {
                // Alternative five is an open lead (Result = 0) whose address has a sales contact
                // dated in the range.
                sSQL = "sc.ContactDate>=" + dtDateFrom.gs2Sql();
            }
            if ( DataTypeFunctions.gbDate(dtDateTo) )
            {
                sSQL = sSQL.gsClauseAnd("sc.ContactDate<" + dtDateTo.AddDays(1).gs2Sql());
            }
            if ( sSQL.bIsNotNullOrEmpty() )
            {
                // Contacts whose description matches '%Mail%Sequen%' or '%news%' do not count
                // toward this alternative. Whether the match is case-sensitive depends on the
                // database collation.
                sSQL = "(l.Result=0 AND EXISTS(SELECT ContactID FROM tdSalesContacts sc " +
                            " WHERE sc.AddressID=l.AddressID" +
                            "    AND sc.ContactDesc NOT LIKE '%Mail%Sequen%'" +
                            "    AND sc.ContactDesc NOT LIKE '%news%' AND " + sSQL + "))";
                if ( RetVal.bIsNotNullOrEmpty() )
                {
                    RetVal = RetVal + " OR " + sSQL;
                }
                else
                {
                    RetVal = sSQL;
                }
            }

            // Bracketing the whole OR group makes the permission clause added below restrict every
            // alternative. Without it the AND would attach only to the last OR term.
            if ( RetVal.bIsNotNullOrEmpty() )
            {
                RetVal = "(" + RetVal + ")";
            }

            sSQL = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Addresses", "");
            if ( sSQL.bIsNotNullOrEmpty() )
            {
                // The permission clause is written against tdAddresses, but here the lead's
                // address is joined as alias a, so the prefix is rewritten to match msGetTables.
                sSQL = StringFunctions.Replace(sSQL, "tdAddresses.", "a.");
                RetVal = RetVal.gsClauseAnd(sSQL);
            }
            return RetVal;
        }	// msGetClause

    }	// LeadChangeLog
}
