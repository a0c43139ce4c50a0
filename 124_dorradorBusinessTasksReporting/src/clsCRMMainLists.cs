/*
 * Two report classes implement the same report interface over CRM lead data: one lists lost leads,
 * and one gives a lead overview seen from a partner. For each class, the host asks for a caption,
 * a column header, a page count and pages of rows. Each class builds one SQL FROM expression that
 * both the body and the page count use. Each class's private msGetClause turns XML parameters into
 * a WHERE clause, and the body and the count share that clause so that they page over the same
 * rows. Footers and info strings are left empty.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using dorrador.Sys;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Reporting
{
    namespace CRMMainLists
    {

        /// <summary>
        /// Report Lost Leads, Version 3.0.0.0
        /// </summary>
        public class LostLeads: wfIRptInterface.IRptInterface
        {

            string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
            {
                return Sys.Main.Dictionary.gsTranslate(oClientInfo,"Verlorene Leads");
            }

            /// <summary>
            /// No info string is given for any nInfoString value; the empty string is returned
            /// unchanged.
            /// </summary>
            string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
            {
                return "";
            }

            wfIRptInterface.clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
            {
                wfIRptInterface.clsRptHeader oRptHeader = new wfIRptInterface.clsRptHeader();

                // The seven column captions follow the order of the selected fields that come
                // after EntityLeads in grsGetRptBody, so a column added here needs a matching
                // field there in the same place.
                oRptHeader.gAddItem("50", "Leadnummer");
                oRptHeader.gAddItem("100", "Erstkontaktdatum");
                oRptHeader.gAddItem("*", "Kurzbezeichnung");
                oRptHeader.gAddItem("150", "Beschreibung");
                oRptHeader.gAddItem("200", "Partner");
                oRptHeader.gAddItem("200", "Gewinner");
                oRptHeader.gAddItem("250", "Grund");

                // Captions are translated after all items are added, so items added after this
                // call would keep their untranslated text.
                oRptHeader.gbTranslateDescriptions(oClientInfo, sCategory: "*");

                return oRptHeader;
            }


            /// <summary>
            /// Returns only page lPage of the filtered rows, with the page size set by the
            /// reporting page-size setting; glGetRptPageCount must use the same setting for its
            /// page numbers to match.
            /// </summary>
            Sys.Data.Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
            {
                Sys.Data.Recordset rs;
                string sClause = null;
                string sSelect;
                string sFrom;
                string sOrder;
                int lPageSize;

                lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

                // EntityLeads carries the lead's address ID as the first field and has no header
                // column; the other aliases match the header captions, except Matchcode, whose
                // header reads Kurzbezeichnung.
                sSelect = " L.AddressID AS EntityLeads, L.LeadNumber AS Leadnummer, L.FirstContactDate AS Erstkontaktdatum, " +
                            " A.Matchcode AS Matchcode, L.LeadDesc AS Beschreibung, A_2.Matchcode AS Partner, " +
                            " A_1.Matchcode AS Gewinner, " +
                            " L.LostReasonText AS Grund ";

                // The leads with their address and competitor are the preserved side of the RIGHT
                // OUTER JOIN, so a lead with no transfer row for its current TransferDate still
                // appears, with a null Partner. Because the competitor join is INNER, a lead
                // without a matching LostCompetitorID is dropped. This string must stay identical
                // to the one in glGetRptPageCount, or the counted pages will not match the
                // returned pages.
                sFrom = " tdPartners P " +
                        " INNER JOIN tdLeadTransfers LT ON P.PartnerID = LT.PartnerID " +
                        " INNER JOIN tdAddresses A_2 ON P.AddressID = A_2.AddressID " +
                        " RIGHT OUTER JOIN tdLeads L " +
                        " INNER JOIN tdAddresses A ON L.AddressID = A.AddressID " +
                        " INNER JOIN tdCompetitors C ON L.LostCompetitorID = C.CompetitorID " +
                        " INNER JOIN tdAddresses A_1 ON C.AddressID = A_1.AddressID ON LT.LeadID = L.LeadID " +
                        " AND LT.TransferDate = L.TransferDate ";

                sClause = msGetClause(oClientInfo, sParams);

                // Rows are sorted by first contact date only, so the order of leads with the same
                // date is left to the database.
                sOrder = "L.FirstContactDate";

                rs = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, 
                                                       sTable: sFrom, sClause: sClause, sOrder: sOrder, 
                                                       sFields: sSelect);

                return rs;
            }

            wfIRptInterface.clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
            {
                // This report has no footer and no group footer; both methods return null and
                // leave sRepeatParam untouched.
                return null;
            }
            wfIRptInterface.clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
            {
                return null;
            }

            /// <summary>
            /// Counts the rows that grsGetRptBody would page through and turns that count into a
            /// number of pages; sInfoText is left unchanged.
            /// </summary>
            int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
            {
                int lCountRecords;
                int lPageSize;
                string sClause = null;
                string sFrom;
                int functionReturnValue = 0;

                //Sql-Clause generieren
                sClause = msGetClause(oClientInfo, sParams);

                //Report-Select-statement
                sFrom = " tdPartners P " +
                        " INNER JOIN tdLeadTransfers LT ON P.PartnerID = LT.PartnerID " +
                        " INNER JOIN tdAddresses A_2 ON P.AddressID = A_2.AddressID " +
                        " RIGHT OUTER JOIN tdLeads L " +
                        " INNER JOIN tdAddresses A ON L.AddressID = A.AddressID " +
                        " INNER JOIN tdCompetitors C ON L.LostCompetitorID = C.CompetitorID " +
                        " INNER JOIN tdAddresses A_1 ON C.AddressID = A_1.AddressID ON LT.LeadID = L.LeadID " +
                        " AND LT.TransferDate = L.TransferDate ";


                // The count uses the same FROM expression and clause as the body, but no select
                // list and no order.
                lCountRecords = DataMethods.glGetDBCount(oClientInfo, sTable: sFrom, sClause: sClause);


                if ((lCountRecords > 0))
                {
                    lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

                    // Integer division rounds up here: with 45 rows and a page size of 20, (45 -
                    // 1) / 20 + 1 = 2 + 1 = 3 pages; with exactly 40 rows, 39 / 20 + 1 = 2 pages.
                    functionReturnValue = ((lCountRecords - 1)/lPageSize + 1);

                }
                else
                {
                    // No rows means zero pages, and the page size is not read in this case.
                    functionReturnValue = 0;
                }

                return functionReturnValue;
            }

            /// <summary>
            /// Parameter-Clause erzeugen
            /// </summary>
            private string msGetClause(ClientInfo oClientInfo, string sClauseParams, string sTable = "")
            {
                string sClause;
                string sParam;
                DateTime dtmParam;

                // The clause always starts with L.Result=2, so every optional filter below is
                // ANDed to it, and this report shows only leads with that result.
                sClause = "L.Result=2";

                // A date bound is added only when the parameter passes gbDate, so an empty or
                // badly formed date leaves that side of the range open; both bounds are inclusive.
                sParam = XmlFunctions.gsGetXMLText(sClauseParams, "txtFirstContactDateFrom");
                if ((DataTypeFunctions.gbDate(sParam)))
                {
                    dtmParam = DataTypeFunctions.gdtCDate(sParam);
                    sClause = DataTools.gsClauseAnd(sClause, sTable + "L.FirstContactDate>=" + DataTools.gsDate2Sql(dtmParam));
                }

                sParam = XmlFunctions.gsGetXMLText(sClauseParams, "txtFirstContactDateTo");
                if ((DataTypeFunctions.gbDate(sParam)))
                {
                    dtmParam = DataTypeFunctions.gdtCDate(sParam);
                    sClause = DataTools.gsClauseAnd(sClause, sTable + "L.FirstContactDate<=" + DataTools.gsDate2Sql(dtmParam));
                }
                //Partner
                sParam = XmlFunctions.gsGetXMLText(sClauseParams, "txtPartnerID");
                // The partner filter refers to LT, the outer-joined transfer, so when it is set,
                // leads with no matching transfer cannot pass it. Whether the value is non-empty
                // is handed to gsClauseAnd as the condition for this term.
                sClause = DataTools.gsClauseAnd(sClause, "LT.PartnerID=" + DataTools.gsStr2Sql(sParam), sParam.bIsNotNullOrEmpty());
                //Wettbewerber
                sParam = XmlFunctions.gsGetXMLText(sClauseParams, "txtLostCompetitorID");
                // Filters on the competitor the lead was lost to, which is the same competitor
                // joined in as Gewinner.
                sClause = DataTools.gsClauseAnd(sClause, "L.LostCompetitorID=" + DataTools.gsStr2Sql(sParam), sParam.bIsNotNullOrEmpty());


                return sClause;
            }


        }//LostLeads




        /// <summary>
        /// Report CRM Lead-Übersicht nach Partner-Ansicht, Version 3.0.0.0
        /// </summary>
        public class PartnerLeads: wfIRptInterface.IRptInterface
        {

            /// <summary>
            /// The caption names one partner when exactly one of txtPartnerID and
            /// txtSenderPartnerID converts to a nonzero number; in every other case, including both
            /// set or both zero, it falls back to the general overview caption.
            /// </summary>
            string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
            {

                string sPartnerMatchcode;
                string sClause;
                string sTableName;
                Int32 lPartner;
                Int32 lSenderPartner;
                string sCaption;
                //Setzt die Caption des Reports neu
                //Enthält ein Partner, so wird der Matchcode als Caption gesetzt.
                lPartner = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtPartnerID"));
                lSenderPartner = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtSenderPartnerID"));


                if ((lPartner != 0 && lSenderPartner == 0))
                {
                    // The matchcode is read through the lead, transfer, partner and address join,
                    // filtered by the receiving partner's ID, so it is the address matchcode of
                    // that partner.
                    sTableName = " tdLeads L INNER JOIN  tdLeadTransfers LT ON L.LeadID = LT.LeadID AND L.TransferDate = LT.TransferDate " +
                                 " INNER JOIN tdPartners P ON LT.PartnerID = P.PartnerID " +
                                 " INNER Join tdAddresses A ON P.AddressID = A.AddressID ";
                    sClause = " LT.PartnerID = " + lPartner;

                    sPartnerMatchcode = DataMethods.gsGetDBValue(oClientInfo, sField: "A.Matchcode", sTable: sTableName, sClause: sClause);

                    sCaption = "Leadübersicht für Partner: " + sPartnerMatchcode;
                }
                else if ((lSenderPartner != 0 && lPartner == 0))
                {
                    sTableName = " tdLeads L INNER JOIN  tdLeadTransfers LT ON L.LeadID = LT.LeadID AND L.TransferDate = LT.TransferDate " +
                                 " INNER JOIN tdPartners P ON LT.PartnerID = P.PartnerID " +
                                 " INNER Join tdAddresses A ON P.AddressID = A.AddressID ";
                    // In the sender branch the filter is on the lead's SenderPartnerID, but the
                    // matchcode still comes from the address of the partner on the joined transfer
                    // row, not from the sender itself.
                    sClause = " L.SenderPartnerID = " + lSenderPartner;

                    sPartnerMatchcode = DataMethods.gsGetDBValue(oClientInfo, sField: "A.Matchcode", sTable: sTableName, sClause: sClause);

                    sCaption = "Leadübersicht für Partner: " + sPartnerMatchcode;

                }
                else
                {
                    sCaption = "Partnerübersicht";
                }

                // The whole caption, with the matchcode already appended, is sent to translation
                // as one string.
                return Sys.Main.Dictionary.gsTranslate(oClientInfo,sCaption);

            }

            string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
            {
                return "";
            }

            wfIRptInterface.clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
            {
                wfIRptInterface.clsRptHeader oRptHeader = new wfIRptInterface.clsRptHeader();

                // The nine captions follow the order of the nine selected fields after EntityLeads
                // in grsGetRptBody; Partnerergebnis is the column that grsGetRptBody rewrites into
                // text.
                oRptHeader.gAddItem("50", "Leadnummer");
                oRptHeader.gAddItem("100", "Erstkontaktdatum");
                oRptHeader.gAddItem("*", "Kurzbezeichnung");
                oRptHeader.gAddItem("150", "Beschreibung");
                oRptHeader.gAddItem("100", "Weiterleitungsdatum", default(wfIRptInterface.PublicEnums.wfEnumAligns), "", 32);
                oRptHeader.gAddItem("150", "Partner-Leadstatus");
                oRptHeader.gAddItem("100", "Leadstatus");
                oRptHeader.gAddItem("100", "Partnerergebnis");
                oRptHeader.gAddItem("150", "Auftragschance");
                oRptHeader.gbTranslateDescriptions(oClientInfo, sCategory: "*");

                return oRptHeader;
            }


            Sys.Data.Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
            {

                Sys.Data.Recordset rs;
                string sClause = null;
                string sSelect;
                string sFrom;
                string sOrder;
                int lPageSize;

                // The page size comes from the same reporting setting that glGetRptPageCount uses.
                lPageSize = Convert.ToInt32((Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting)));

                //Report-Select-statement
                sSelect = "  L.AddressID AS EntityLeads, L.LeadNumber, L.FirstContactDate, A.Matchcode, L.LeadDesc, " +
                          "  L.TransferDate, LTS.StateDesc AS Weiterleitungsstatus, LST.StateDesc, CONVERT(nvarchar,LT.Result) AS Ergebnis, SO.OpportunityDesc ";


                // Leads with their address form the preserved side of the outer joins, so a lead
                // without a transfer, transfer state, sales opportunity, representative, lead
                // state or source still appears, with nulls in those columns. This string must
                // stay identical to the one in glGetRptPageCount.
                sFrom = " tdSalesOpportunities SO RIGHT OUTER JOIN " +
                        "  tdLeadTransferStates LTS RIGHT OUTER JOIN " +
                        "  tdPartners P INNER JOIN " +
                        "  tdLeadTransfers LT ON P.PartnerID = LT.PartnerID INNER JOIN " +
                        "  tdAddresses A_1 ON P.AddressID = A_1.AddressID ON LTS.StateID = LT.TransferState RIGHT OUTER JOIN " +
                        "  tdLeads L INNER JOIN " +
                        "  tdAddresses A ON L.AddressID = A.AddressID LEFT OUTER JOIN " +
                        "  tdRepresentatives R INNER JOIN " +
                        "  tdAddresses A_2 ON R.AddressID = A_2.AddressID ON L.RepresentativeID = R.RepresentativeID ON LT.LeadID = L.LeadID AND  " +
                        "  LT.TransferDate = L.TransferDate ON SO.OpportunityID = L.OpportunityID LEFT OUTER JOIN " +
                        "  tdLeadStates LST ON L.LeadState = LST.StateID LEFT OUTER JOIN " +
                        "  tdLeadSources LS ON L.LeadSource = LS.SourceID ";

                sClause = msGetClause(oClientInfo, sParams);
                // The sort order comes straight from the cboOrder parameter.
                sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder");
                // Any order value with characters other than word characters, dots, whitespace,
                // commas and square brackets is replaced by an empty string, and a null value is
                // tested as empty.
                if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^[\w\.\s,\[\]]*$")) sOrder = "";

                //Übersetzte Texte als Array speichern
                string[] OpWon_0 = new string[] {"offen", "Gewonnen", "Verloren"};
                // The array is translated in place, so the three entries stay in the positions
                // that match the result values 0, 1 and 2.
                Sys.Main.Dictionary.gbTranslateArray(oClientInfo, ref OpWon_0);


                rs = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize,
                                                        sFields: sSelect, sTable: sFrom, 
                                                        sClause: sClause, sOrder: sOrder);




                //Ergebnis in entsprechenden String umwandeln
                while (rs.EOF == false)
                {
                    // Values 0, 1 and 2 become the translated words at those indexes in OpWon_0,
                    // for example 1 becomes the translated Gewonnen; any other value keeps its
                    // converted numeric text.
                    if (rs.get_Item("Ergebnis").lValue == 0) 
                    {
                        rs.get_Item("Ergebnis").Value =  OpWon_0[0];
                    }
                    else if (rs.get_Item("Ergebnis").lValue == 1) {
                        rs.get_Item("Ergebnis").Value =  OpWon_0[1];
                    }
                    else if (rs.get_Item("Ergebnis").lValue == 2) {
                        rs.get_Item("Ergebnis").Value =  OpWon_0[2];
                    }
                    rs.MoveNext();
                }

                // The loop leaves the recordset at EOF, so it is moved back to the first row
                // before being returned.
                rs.MoveFirst();
                return rs;
            }

            wfIRptInterface.clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
            {
                // This report also has no footer and no group footer.
                return null;
            }
            wfIRptInterface.clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
            {
                return null;
            }

            int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
            {

                int lCountRecords;
                int lPageSize;
                string sClause=null;
                string sFrom;
                int functionReturnValue = 0;

                //Sql-Clause generieren
                sClause = msGetClause(oClientInfo, sParams);

                //Report-Select-statement
                sFrom = " tdSalesOpportunities SO RIGHT OUTER JOIN " +
                        "  tdLeadTransferStates LTS RIGHT OUTER JOIN " +
                        "  tdPartners P INNER JOIN " +
                        "  tdLeadTransfers LT ON P.PartnerID = LT.PartnerID INNER JOIN " +
                        "  tdAddresses A_1 ON P.AddressID = A_1.AddressID ON LTS.StateID = LT.TransferState RIGHT OUTER JOIN " +
                        "  tdLeads L INNER JOIN " +
                        "  tdAddresses A ON L.AddressID = A.AddressID LEFT OUTER JOIN " +
                        "  tdRepresentatives R INNER JOIN " +
                        "  tdAddresses A_2 ON R.AddressID = A_2.AddressID ON L.RepresentativeID = R.RepresentativeID ON LT.LeadID = L.LeadID AND  " +
                        "  LT.TransferDate = L.TransferDate ON SO.OpportunityID = L.OpportunityID LEFT OUTER JOIN " +
                        "  tdLeadStates LST ON L.LeadState = LST.StateID LEFT OUTER JOIN " +
                        "  tdLeadSources LS ON L.LeadSource = LS.SourceID ";

                // The page count uses the same FROM expression and clause as the body, so the
                // number of pages matches the rows the body can return.
                lCountRecords = DataMethods.glGetDBCount(oClientInfo, sTable: sFrom, sClause: sClause);


                if ((lCountRecords > 0))
                {
                    lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

                    // The page count is rounded up the same way as in LostLeads: 21 rows with a
                    // page size of 20 give (21 - 1) / 20 + 1 = 2 pages.
                    functionReturnValue = ((lCountRecords - 1) / lPageSize + 1);

                }
                else
                {
                    functionReturnValue = 0;
                }

                return functionReturnValue;

            }

            /// <summary>
            /// Parameter-Clause erzeugen
            /// </summary>
            private string msGetClause(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, string sTable = "")
            {
                string sClause;
                string sParam;
                DateTime dtmParam;

                // The clause starts empty, so with no parameters set every lead in the join is
                // shown, and gsClauseAnd builds the clause only from the filters present.
                sClause = "";

                //Partner
                sParam = XmlFunctions.gsGetXMLText(sParams, "txtPartnerID");
                // The receiving partner filter and the sender filter below are independent terms,
                // so setting both requires a lead to match both.
                sClause = DataTools.gsClauseAnd(sClause, "LT.PartnerID=" + DataTools.gsStr2Sql(sParam), sParam.bIsNotNullOrEmpty());

                //Absender
                sParam = XmlFunctions.gsGetXMLText(sParams, "txtSenderPartnerID");
                sClause = DataTools.gsClauseAnd(sClause, "L.SenderPartnerID=" + DataTools.gsStr2Sql(sParam), sParam.bIsNotNullOrEmpty());

                //Erstkontaktdatum
                sParam = XmlFunctions.gsGetXMLText(sParams, "txtFirstContactDateFrom");
                // Both first contact date bounds are inclusive, and each is added only when its
                // text passes gbDate.
                if ((DataTypeFunctions.gbDate(sParam)))
                {
                    dtmParam = DataTypeFunctions.gdtCDate(sParam);
                    sClause = DataTools.gsClauseAnd(sClause, sTable + "L.FirstContactDate>=" + DataTools.gsDate2Sql(dtmParam));
                }

                sParam = XmlFunctions.gsGetXMLText(sParams, "txtFirstContactDateTo");
                if ((DataTypeFunctions.gbDate(sParam)))
                {
                    dtmParam = DataTypeFunctions.gdtCDate(sParam);
                    sClause = DataTools.gsClauseAnd(sClause, sTable + "L.FirstContactDate<=" + DataTools.gsDate2Sql(dtmParam));
                }

                //Weiterleitungsdatum
                sParam = XmlFunctions.gsGetXMLText(sParams, "txtTransferDateFrom");
                // Transfer date bounds filter the lead's current TransferDate, the same column
                // used to join the transfer row.
                if ((DataTypeFunctions.gbDate(sParam)))
                {
                    dtmParam = DataTypeFunctions.gdtCDate(sParam);
                    sClause = DataTools.gsClauseAnd(sClause, sTable + "L.TransferDate>=" + DataTools.gsDate2Sql(dtmParam));
                }

                sParam = XmlFunctions.gsGetXMLText(sParams, "txtTransferDateTo");
                if ((DataTypeFunctions.gbDate(sParam)))
                {
                    dtmParam = DataTypeFunctions.gdtCDate(sParam);
                    sClause = DataTools.gsClauseAnd(sClause, sTable + "L.TransferDate<=" + DataTools.gsDate2Sql(dtmParam));
                }

                //Partnerergebnis
                sParam = XmlFunctions.gsGetXMLText(sParams, "cboResult");
                // Filters on the partner's result as stored on the transfer, the same value that
                // grsGetRptBody shows as translated text.
                sClause = DataTools.gsClauseAnd(sClause, "LT.Result=" + DataTools.gsStr2Sql(sParam), sParam.bIsNotNullOrEmpty());

                //Weiterleitungsdatum
                sParam = XmlFunctions.gsGetXMLText(sParams, "txtTransferDate");
                if ((DataTypeFunctions.gbDate(sParam)))
                {
                    dtmParam = DataTypeFunctions.gdtCDate(sParam);
                    sClause = DataTools.gsClauseAnd(sClause, sTable + "L.TransferDate>=" + DataTools.gsDate2Sql(dtmParam));
                }

                return sClause;

            }


        }//PartnerLeads


    }//CRMMainLists


}//Reporting
