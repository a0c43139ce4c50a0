/*
 * Builds a weekly visit report for one reference date. Group 1 lists visits of the week before
 * that date's week and group 2 those of the week after, each covering weekdays 1 to 6 as numbered
 * by glGetWeekDay. msGetClauseLW and msGetClauseNW build the two WHERE clauses from txtDate (today
 * when empty) and txtRepresentativeID. grsGetRptBody joins two selects with the same columns by
 * UNION, each tagged with a constant RptGroupReport, and sorts by that tag. glGetRptPageCount adds
 * up separate counts of both halves, and gsGetRptInfoString runs the union again to decide whether
 * a heading is shown.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.FrontendSystem.Calendar;
using System;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;


namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
    /// <summary>
    /// The class has no fields; both clause builders are rerun on every call from sParams and the
    /// current date.
    /// </summary>
    public class SalesWeekReportRep : IRptInterface
    {
        string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Sys.Main.Dictionary.gsTranslate(oClientInfo, "Wochenbericht");
        }

        /// <summary>
        /// Builds the whole two-part query into info on every call, but only the group-title case
        /// runs it; other nInfoString values return the empty string.
        /// </summary>
        string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            string sInfotext = "";
            string info = "";


            string PageCount =
                Convert.ToString(Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));

            //Select1
            string sSelect1 = "SELECT SC.ContactID AS EntityVisits, " +
                             " SC.ContactDate AS Datum, " +
                             " SC.ContactDesc AS Beschreibung, " +
                             " SCTO.TopicDesc AS Thema, " +
                             " CONVERT(nvarchar,SC.ContactDescText) AS Text, " +
                             "SCTY.TypeDesc AS Kontaktart, " +
                             "A.Matchcode AS Vertreter, " +
                             " SCR.ResultDesc AS Ergebnis," +
                             " 1 AS RptGroupReport ";

            // info gathers a complete SQL statement, SELECT through ORDER BY, because
            // grsGetDBRecordsetPageDirect takes raw SQL instead of separate parts.
            // CONVERT(nvarchar, ...) without a length yields SQL Server's default of 30
            // characters; no column value is read here, so only whether rows exist matters.
            info = sSelect1;
            
            //From
            string sFrom = " tdSalesContactResults SCR " +
                           " INNER Join tdSalesContacts SC ON SCR.ResultID = SC.ContactResult  " +
                           " INNER Join tdVisits V ON SC.ContactID = V.SalesContactID " +
                           " LEFT OUTER JOIN tdSalesContactTopics SCTO ON SC.ContactTopic = SCTO.TopicID " +
                           " LEFT OUTER JOIN tdAddresses A " +
                           " RIGHT OUTER JOIN tdRepresentatives R ON A.AddressID = R.AddressID ON SC.RepresentativeID = R.RepresentativeID " +
                           " LEFT OUTER JOIN tdSalesContactTypes SCTY ON SC.ContactType = SCTY.TypeID";
            info = info + " FROM " + sFrom;

            //Standardfilter
            //Letzte Woche
            string sClauseLW = msGetClauseLW(oClientInfo, sParams);
            info = info + " WHERE " + sClauseLW;

            //Select2
            string sSelect2 = "SELECT SC.ContactID AS EntityVisits, " +
                             " SC.ContactDate AS Datum, " +
                             " SC.ContactDesc AS Beschreibung, " +
                             " SCTO.TopicDesc AS Thema, " +
                             " CONVERT(nvarchar,SC.ContactDescText) AS Text, " +
                             "SCTY.TypeDesc AS Kontaktart, " +
                             "A.Matchcode AS Vertreter, " +
                             " SCR.ResultDesc AS Ergebnis," +
                             " 2 AS RptGroupReport ";

            // UNION removes duplicate rows, but the constant RptGroupReport differs between the
            // halves, so rows from different halves never merge.
            info = info + " UNION " + sSelect2;
            info = info + " FROM " + sFrom;

            //Nächste Woche
            string sClauseNW = msGetClauseNW(oClientInfo, sParams);
            info = info + " WHERE " + sClauseNW;

            //Sortierung
            info = info + " ORDER BY RptGroupReport";

            // hier neue Funktionen anlegen, die einen einzeiligen Infostring
            // (max. 35 Zeichen lang) für den jeweiligen Enumerator zurückliefert
            switch (nInfoString)
            {
                // RptGroupValue is the RptGroupReport constant of the group being titled;
                // Convert.ToInt32 throws FormatException for text that is not a number.
                case PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle:
                    // Gruppenüberschriften

                    int lParam = Convert.ToInt32(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "RptGroupValue"));

                    // Only page 1 is fetched, to see whether the union returns any row; with no
                    // rows the heading stays empty.
                    Recordset rs_tdRepresentatives = Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, 1, Convert.ToInt32(PageCount), info);

                    if (rs_tdRepresentatives.EOF == false)
                    {
                        // 1 gives the last-week heading; any other value gives the next-week
                        // heading.
                        if (lParam == 1)
                            sInfotext = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Liste der  Besuche der letzen Woche");
                        else
                            sInfotext = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Liste der  geplanten Besuche der nächsten Woche");
                    }
                    rs_tdRepresentatives.Close();
                    break;
            }
            return sInfotext;
        }

        /// <summary>
        /// The eight descriptions match the body's column aliases: Vertreter is the
        /// representative's matchcode from A and Adresse the contact's address from A2. They are
        /// translated after every item is added.
        /// </summary>
        clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oHeader = new clsRptHeader();

            //Überschrift aufbauen

            //Datum;Beschreibung;Thema;Text;Kontaktart;Vertreter;Ergebnis;Adresse
            oHeader.gAddItem("70", "Datum");
            oHeader.gAddItem("100", "Beschreibung");
            oHeader.gAddItem("100", "Thema");
            oHeader.gAddItem("100", "Text");
            oHeader.gAddItem("100", "Kontaktart");
            oHeader.gAddItem("100", "Vertreter");
            oHeader.gAddItem("100", "Ergebnis");
            oHeader.gAddItem("100", "Adresse", PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);

            oHeader.gbTranslateDescriptions(oClientInfo);

            return oHeader;
        }

        Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo,
                                              string sParams,
                                              int lPage)
        {

            Recordset oRecordset;

            // Rows per page come from the client's reporting page-size setting.
            string PageCount =
                Convert.ToString(Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));

            //Select
            string sSelect1 = "SELECT SC.ContactID AS EntityVisits, " +
                             " SC.ContactDate AS Datum, " +
                             " SC.ContactDesc AS Beschreibung, " +
                             " SCTO.TopicDesc AS Thema, " +
                             " CONVERT(nvarchar(max),SC.ContactDescText) AS Text, " +
                             "SCTY.TypeDesc AS Kontaktart, " +
                             "A.Matchcode AS Vertreter, " +
                             " SCR.ResultDesc AS Ergebnis, "+
                             "A2.Matchcode AS Adresse ";
            // sSelect1 holds the columns both halves share; each half adds its own group constant,
            // 1 for last week here and 2 below. The text is converted to nvarchar(max), so it is
            // not cut short.
            string sSelect = sSelect1+", 1 AS RptGroupReport ";
            string sQuery = sSelect;
            
            //From
            string sFrom = " tdSalesContactResults SCR " +
                           " INNER Join tdSalesContacts SC ON SCR.ResultID = SC.ContactResult  " +
                           " INNER Join tdVisits V ON SC.ContactID = V.SalesContactID " +
                           " LEFT OUTER JOIN tdSalesContactTopics SCTO ON SC.ContactTopic = SCTO.TopicID " +
                           " LEFT OUTER JOIN tdAddresses A " +
                           " RIGHT OUTER JOIN tdRepresentatives R ON A.AddressID = R.AddressID ON SC.RepresentativeID = R.RepresentativeID " +
                           " LEFT OUTER JOIN tdSalesContactTypes SCTY ON SC.ContactType = SCTY.TypeID " +
                           " LEFT OUTER JOIN tdAddresses A2 ON SC.AddressID=A2.AddressID ";
            // The FROM adds A2, the contact's own address, to the joins the counts use; A is the
            // representative's address through the nested RIGHT OUTER JOIN.
            sQuery = sQuery + " FROM " + sFrom;

            //Standardfilter
            //Letzte Woche
            string sClauseLW = msGetClauseLW(oClientInfo, sParams);
            sQuery = sQuery + " WHERE " + sClauseLW;

            string sQuery2 = sSelect1 + ", 2 AS RptGroupReport ";
            sQuery = sQuery + " UNION " + sQuery2;
            sQuery = sQuery + " FROM " + sFrom;

            //Nächste Woche
            string sClauseNW = msGetClauseNW(oClientInfo, sParams);
            // Group 2 takes the next-week clause. The ORDER BY that follows sorts by
            // RptGroupReport only, so last-week rows come first and the order within a group is
            // left to the database.
            sQuery = sQuery + " WHERE " + sClauseNW;

            //Sortierung
            sQuery = sQuery + " ORDER BY RptGroupReport";
            
            //DataRecordset erzeugen
            oRecordset = Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo,
                                                                          lPage,
                                                                          Convert.ToInt32(PageCount),
                                                                          sQuery);
            
            return oRecordset;
        }

        clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo,
                                                  string sParams,
                                                  ref string sRepeatParam)
        {
            // This report has no report footer.
            return null;
        }

        clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // No group footer; vntGroupValue is not used.
            return null;
        }

        int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo,
                                            string sParams,
                                            ref string sInfoText)
        {
            int lPage;

            int lCount;
            int lCountLW;
            int lCountNW;

            //Filter
            string sClauseLW = msGetClauseLW(oClientInfo, sParams);
            string sClauseNW = msGetClauseNW(oClientInfo, sParams);

            // These are the body's joins without A2, filtered by each week's clause in turn.
            string sSQLFrom = " tdSalesContactResults SCR " +
                              " INNER Join tdSalesContacts SC ON SCR.ResultID = SC.ContactResult  " +
                              " INNER Join tdVisits V ON SC.ContactID = V.SalesContactID " +
                              " LEFT OUTER JOIN tdSalesContactTopics SCTO ON SC.ContactTopic = SCTO.TopicID " +
                              " LEFT OUTER JOIN tdAddresses A " +
                              " RIGHT OUTER JOIN tdRepresentatives R ON A.AddressID = R.AddressID ON SC.RepresentativeID = R.RepresentativeID " +
                              " LEFT OUTER JOIN tdSalesContactTypes SCTY ON SC.ContactType = SCTY.TypeID";

            //Datensätze ziehen
            lCountLW = Sys.Data.DataMethods.glGetDBCount(oClientInfo, sSQLFrom, sClauseLW);
            lCountNW = Sys.Data.DataMethods.glGetDBCount(oClientInfo, sSQLFrom, sClauseNW);

            // The two counts are added and rounded up to whole pages. Example: 12 last-week and 9
            // next-week rows at page size 10 give 21 rows and ((21-1)/10)+1 = 3 pages; no rows at
            // all give 0.
            lCount = lCountLW + lCountNW;


            if (lCount > 0)
            {
                int lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                lPage = ((lCount - 1) / lPageSize) + 1;
            }
            else
            {
                lPage = 0;
            }

            return lPage;
        }

        /// <summary>
        /// Builds the last-week WHERE text. An empty txtDate becomes today's date. A value that
        /// gbDate rejects adds no date window, so only the representative and visit-type conditions
        /// remain. sTable is put in front of the date condition only.
        /// </summary>
        private string msGetClauseLW(ClientInfo oClientInfo,
                               string sParams,
                               string sTable = "")
        {
            string sClause = "";
            string sValue = "";

            //Letzte Woche
            sValue = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDate");
            if (sValue.bIsNullOrEmpty())
                sValue = Sys.Tools.DataTypeFunctions.gsCStr(DateTime.Today); //wenn nichts angegeben wurde Tagesdatum

            if (Sys.Tools.DataTypeFunctions.gbDate(sValue))
            {
                DateTime dDate =  Sys.Tools.DataTypeFunctions.gdtCDate(sValue);

                // glGetWeekDay gives the date's weekday as a number; only 1 to 7 have cases, and
                // any other result adds no date window.
                int iWeekDay = ToolFunctions.glGetWeekDay(dDate);

                //Letzte Woche
                switch (iWeekDay)
                {
                        
                    // For weekday n the inclusive window runs from n+6 to n+1 days before the
                    // date, which is days 1 to 6 of the previous week. Example: for n=3 the
                    // current week began 2 days earlier, so last week runs from -9 to -4.
                    case 1:
                        sClause = Sys.Data.DataTools.gsClauseAnd(sClause, sTable + "(SC.ContactDate>=DATEADD(day,-7," + Sys.Data.DataTools.gsDate2Sql(dDate) + ")"
                                                                                        + " AND SC.ContactDate<=DATEADD(day,-2," + Sys.Data.DataTools.gsDate2Sql(dDate) + "))");
                        break;


                    case 2:
                        sClause = Sys.Data.DataTools.gsClauseAnd(sClause, sTable + "(SC.ContactDate>=DATEADD(day,-8," + Sys.Data.DataTools.gsDate2Sql(dDate) + ")"
                                                                                        + " AND SC.ContactDate<=DATEADD(day,-3," + Sys.Data.DataTools.gsDate2Sql(dDate) + "))");
                        break;


                    case 3:
                        sClause = Sys.Data.DataTools.gsClauseAnd(sClause, sTable + "(SC.ContactDate>=DATEADD(day,-9," + Sys.Data.DataTools.gsDate2Sql(dDate) + ")"
                                                                                        + " AND SC.ContactDate<=DATEADD(day,-4," + Sys.Data.DataTools.gsDate2Sql(dDate) + "))");
                        break;

                    case 4:
                        sClause = Sys.Data.DataTools.gsClauseAnd(sClause, sTable + "(SC.ContactDate>=DATEADD(day,-10," + Sys.Data.DataTools.gsDate2Sql(dDate) + ")"
                                                                                        + " AND SC.ContactDate<=DATEADD(day,-5," + Sys.Data.DataTools.gsDate2Sql(dDate) + "))");
                        break;

                    case 5:
                        sClause = Sys.Data.DataTools.gsClauseAnd(sClause, sTable + "(SC.ContactDate>=DATEADD(day,-11," + Sys.Data.DataTools.gsDate2Sql(dDate) + ")"
                                                                                        + " AND SC.ContactDate<=DATEADD(day,-6," + Sys.Data.DataTools.gsDate2Sql(dDate) + "))");
                        break;

                    case 6:
                        sClause = Sys.Data.DataTools.gsClauseAnd(sClause, sTable + "(SC.ContactDate>=DATEADD(day,-12," + Sys.Data.DataTools.gsDate2Sql(dDate) + ")"
                                                                                        + " AND SC.ContactDate<=DATEADD(day,-7," + Sys.Data.DataTools.gsDate2Sql(dDate) + "))");
                        break;
                    case 7:
                        sClause = Sys.Data.DataTools.gsClauseAnd(sClause, sTable + "(SC.ContactDate>=DATEADD(day,-13," + Sys.Data.DataTools.gsDate2Sql(dDate) + ")"
                                                                                        + " AND SC.ContactDate<=DATEADD(day,-8," + Sys.Data.DataTools.gsDate2Sql(dDate) + "))");
                        break;


                }
                

            }


            // An empty txtRepresentativeID keeps the visits of every representative.
            sValue = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtRepresentativeID");
            sClause = Sys.Data.DataTools.gsClauseAnd(sClause,
                                                     "SC.RepresentativeID=" + Sys.Data.DataTools.gsStr2Sql(sValue),
                                                     sValue.bIsNotNullOrEmpty());


            // Always added, so only contact types marked as visits count; SCTY is outer-joined,
            // and a contact without a type fails the test.
            sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "(SCTY.IsVisit=-1)");

            return sClause;
        }

        /// <summary>
        /// Works like msGetClauseLW with forward offsets, using the same default date and the same
        /// representative and visit-type conditions.
        /// </summary>
        private string msGetClauseNW(ClientInfo oClientInfo,
                               string sParams,
                               string sTable = "")
        {
            string sClause = "";
            string sValue = "";

            //Nächste Woche
            sValue = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDate");
            if (sValue.bIsNullOrEmpty())
                sValue = Sys.Tools.DataTypeFunctions.gsCStr(DateTime.Today); //wenn nichts angegeben wurde Tagesdatum

            if (Sys.Tools.DataTypeFunctions.gbDate(sValue))
            {
                DateTime dDate = Sys.Tools.DataTypeFunctions.gdtCDate(sValue);

                int iWeekDay = ToolFunctions.glGetWeekDay(dDate);

                //Nächste Woche
                switch (iWeekDay)
                {

                    // For weekday n the inclusive window runs from 8-n to 13-n days after the
                    // date, which is days 1 to 6 of the following week. Example: n=1 gives +7 to
                    // +12, and n=7 gives +1 to +6 because the next week starts the day after.
                    case 1:
                        sClause = Sys.Data.DataTools.gsClauseAnd(sClause, sTable + "(SC.ContactDate>=DATEADD(day,7," + Sys.Data.DataTools.gsDate2Sql(dDate) + ")"
                                                                                        + " AND SC.ContactDate<=DATEADD(day,12," + Sys.Data.DataTools.gsDate2Sql(dDate) + "))");
                        break;

                    case 2:
                        sClause = Sys.Data.DataTools.gsClauseAnd(sClause, sTable + "(SC.ContactDate>=DATEADD(day,6," + Sys.Data.DataTools.gsDate2Sql(dDate) + ")"
                                                                                        + " AND SC.ContactDate<=DATEADD(day,11," + Sys.Data.DataTools.gsDate2Sql(dDate) + "))");
                        break;

                    case 3:
                        sClause = Sys.Data.DataTools.gsClauseAnd(sClause, sTable + "(SC.ContactDate>=DATEADD(day,5," + Sys.Data.DataTools.gsDate2Sql(dDate) + ")"
                                                                                        + " AND SC.ContactDate<=DATEADD(day,10," + Sys.Data.DataTools.gsDate2Sql(dDate) + "))");
                        break;

                    case 4:
                        sClause = Sys.Data.DataTools.gsClauseAnd(sClause, sTable + "(SC.ContactDate>=DATEADD(day,4," + Sys.Data.DataTools.gsDate2Sql(dDate) + ")"
                                                                                        + " AND SC.ContactDate<=DATEADD(day,9," + Sys.Data.DataTools.gsDate2Sql(dDate) + "))");
                        break;

                    case 5:
                        sClause = Sys.Data.DataTools.gsClauseAnd(sClause, sTable + "(SC.ContactDate>=DATEADD(day,3," + Sys.Data.DataTools.gsDate2Sql(dDate) + ")"
                                                                                        + " AND SC.ContactDate<=DATEADD(day,8," + Sys.Data.DataTools.gsDate2Sql(dDate) + "))");
                        break;

                    case 6:
                        sClause = Sys.Data.DataTools.gsClauseAnd(sClause, sTable + "(SC.ContactDate>=DATEADD(day,2," + Sys.Data.DataTools.gsDate2Sql(dDate) + ")"
                                                                                        + " AND SC.ContactDate<=DATEADD(day,7," + Sys.Data.DataTools.gsDate2Sql(dDate) + "))");
                        break;
                    case 7:
                        sClause = Sys.Data.DataTools.gsClauseAnd(sClause, sTable + "(SC.ContactDate>=DATEADD(day,1," + Sys.Data.DataTools.gsDate2Sql(dDate) + ")"
                                                                                        + " AND SC.ContactDate<=DATEADD(day,6," + Sys.Data.DataTools.gsDate2Sql(dDate) + "))");
                        break;

                }
                

            }


            // An empty txtRepresentativeID keeps every representative.
            sValue = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtRepresentativeID");
            sClause = Sys.Data.DataTools.gsClauseAnd(sClause,
                                                     "SC.RepresentativeID=" + Sys.Data.DataTools.gsStr2Sql(sValue),
                                                     sValue.bIsNotNullOrEmpty());

            // The same visit-type restriction as the last-week clause, so both halves see the same
            // contact types.
            sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "(SCTY.IsVisit=-1)");

            return sClause;
        }
    }

}
