/*
 * Builds a list of visit contacts grouped by sales representative, answering the IRptInterface
 * calls of the reporting framework. msGetClause turns the XML filter parameters into one WHERE
 * clause, and the group title, page count and body all reuse it so they work on the same rows.
 * glGetRptPageCount counts those rows to size the report. grsGetRptBody fetches one page ordered
 * by representative first. gsGetRptInfoString looks up the representative's matchcode for each
 * group heading, and the header descriptions match the column aliases of the body select.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using System;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;


namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
    /// <summary>
    /// The class has no fields; every member rebuilds its filter from sParams, so the framework may
    /// call them in any order.
    /// </summary>
    public class SalesVisitsListRepresentative : IRptInterface
    {
        string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Sys.Main.Dictionary.gsTranslate(oClientInfo, "Besuchsliste pro Vertreter");
        }

        /// <summary>
        /// Only the group-title case is handled; any other nInfoString value skips the switch and
        /// returns the empty string.
        /// </summary>
        string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            string sInfotext = "";

            // Standardfilter
            string sClause = msGetClause(oClientInfo, sParams);

            // The nested "tdAddresses A RIGHT OUTER JOIN tdRepresentatives R ... ON ..." joins A
            // to the representative's own address before that pair is joined to SC, so A.Matchcode
            // is the representative's matchcode and not the visited address. SCR, SC and V are
            // inner joins, so only contacts that have a result row and a visit row appear.
            string sFrom = " tdSalesContactResults SCR " +
                           " INNER Join tdSalesContacts SC ON SCR.ResultID = SC.ContactResult  " +
                           " INNER Join tdVisits V ON SC.ContactID = V.SalesContactID " +
                           " LEFT OUTER JOIN tdSalesContactTopics SCTO ON SC.ContactTopic = SCTO.TopicID " +
                           " LEFT OUTER JOIN tdAddresses A " +
                           " RIGHT OUTER JOIN tdRepresentatives R ON A.AddressID = R.AddressID ON SC.RepresentativeID = R.RepresentativeID " +
                           " LEFT OUTER JOIN tdSalesContactTypes SCTY ON SC.ContactType = SCTY.TypeID";

            // hier neue Funktionen anlegen, die einen einzeiligen Infostring
            // (max. 35 Zeichen lang) für den jeweiligen Enumerator zurückliefert
            switch (nInfoString)
            {
                case PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle:
                    // Gruppenüberschriften

                    int lRepresentativeID = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "RptGroupValue"));

                    // Runs the report filter again, limited to this one representative, so a
                    // heading is only built when that representative still has matching rows; only
                    // the first row is looked at.
                    Recordset rs_tdRepresentatives = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo,
                                                                "A.Matchcode",
                                                                sFrom,
                                                                sClause + "AND SC.RepresentativeID=" + lRepresentativeID.ToString());

                    if (rs_tdRepresentatives.EOF == false)
                    {                 
                        sInfotext = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Vertreter:");

                        // A representative without an address gets a null Matchcode from the outer
                        // join, and the title is then the translated label alone.
                        if (!Sys.Tools.DataTypeFunctions.IsDBNull(rs_tdRepresentatives.get_Fields("Matchcode").Value)) 
                            sInfotext += " " + rs_tdRepresentatives.get_Fields("Matchcode").ToString();
                    }

                    rs_tdRepresentatives.Close();

                    break;
            }

            return sInfotext;
        }

        /// <summary>
        /// The descriptions are the column aliases of grsGetRptBody, Datum through Adresse, in the
        /// same order; gbTranslateDescriptions runs after every item is added so all of them are
        /// translated.
        /// </summary>
        clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oHeader = new clsRptHeader();

            //Überschrift aufbauen

            //Datum;Beschreibung;Thema;Text;Kontaktart;Ergebnis;Adresse
            oHeader.gAddItem("70", "Datum");
            oHeader.gAddItem("100", "Beschreibung");
            oHeader.gAddItem("100", "Thema");
            oHeader.gAddItem("100", "Text");
            oHeader.gAddItem("100", "Kontaktart");                    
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

            // Rows per page come from the client's reporting page-size setting and are converted
            // back to an int for the paged query.
            string PageCount =
                Convert.ToString(Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));


            // Fließtext
            string sSelect = " SC.ContactID AS EntityVisits, " +
                             " SC.ContactDate AS Datum, " +
                             " SC.ContactDesc AS Beschreibung, " +
                             " SCTO.TopicDesc AS Thema, " +
                             " SC.ContactDescText AS Text, " +
                             "SCTY.TypeDesc AS Kontaktart, " +
                             " SCR.ResultDesc AS Ergebnis," +
                             " SC.RepresentativeID AS RptGroupRepresentative, "+
                             " A2.Matchcode AS Adresse ";

            // Adds A2, the contact's own address, which fills the Adresse column; the matchcode
            // filters still work on A, the representative's address.
            string sFrom = " tdSalesContactResults SCR " +
                           " INNER Join tdSalesContacts SC ON SCR.ResultID = SC.ContactResult  " +
                           " INNER Join tdVisits V ON SC.ContactID = V.SalesContactID " +
                           " LEFT OUTER JOIN tdSalesContactTopics SCTO ON SC.ContactTopic = SCTO.TopicID " +
                           " LEFT OUTER JOIN tdAddresses A " +
                           " RIGHT OUTER JOIN tdRepresentatives R ON A.AddressID = R.AddressID ON SC.RepresentativeID = R.RepresentativeID " +
                           " LEFT OUTER JOIN tdSalesContactTypes SCTY ON SC.ContactType = SCTY.TypeID " +
                           " LEFT OUTER JOIN tdAddresses A2 ON SC.AddressID=A2.AddressID ";

            // Standardfilter
            string sClause = msGetClause(oClientInfo, sParams);

            // Gruppenfolge
            string sOrder = "SC.RepresentativeID";
            
            // Sortierung
            string sOrderValue = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder");
            // cboOrder is appended after the representative column only when it consists of word
            // characters, whitespace, dots, commas and square brackets alone; an empty or other
            // value leaves the order by representative only. Example: "SC.ContactDate DESC" gives
            // "SC.RepresentativeID,SC.ContactDate DESC".
            if (System.Text.RegularExpressions.Regex.IsMatch(sOrderValue ?? "", @"^[\w\s\.,\[\]]+$"))
                sOrder = sOrder + "," + sOrderValue;


            //DataRecordset erzeugen
            oRecordset = Sys.Data.DataMethods.grsGetDBRecordsetPage(oClientInfo,
                                                                    lPage,
                                                                    Convert.ToInt32(PageCount),
                                                                    sSelect,
                                                                    sFrom,
                                                                    sClause,
                                                                    "",
                                                                    sOrder);
            return oRecordset;
        }

        clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo,
                                                  string sParams,
                                                  ref string sRepeatParam)
        {
            // This report has no report footer.
            return null;
        }

        /// <summary>
        /// No group footer either; vntGroupValue is not used.
        /// </summary>
        clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo,
                                            string sParams,
                                            ref string sInfoText)
        {
            int lPage;

            //Filter
            string sClause = msGetClause(oClientInfo, sParams);

            string sSQLFrom = " tdSalesContactResults SCR " +
                              " INNER Join tdSalesContacts SC ON SCR.ResultID = SC.ContactResult  " +
                              " INNER Join tdVisits V ON SC.ContactID = V.SalesContactID " +
                              " LEFT OUTER JOIN tdSalesContactTopics SCTO ON SC.ContactTopic = SCTO.TopicID " +
                              " LEFT OUTER JOIN tdAddresses A " +
                              " RIGHT OUTER JOIN tdRepresentatives R ON A.AddressID = R.AddressID ON SC.RepresentativeID = R.RepresentativeID " +
                              " LEFT OUTER JOIN tdSalesContactTypes SCTY ON SC.ContactType = SCTY.TypeID";

            //Datensätze ziehen
            int lCount = Sys.Data.DataMethods.glGetDBCount(oClientInfo, sSQLFrom, sClause);

            // Rounds the row count up to whole pages. Example: 45 rows at page size 20 give
            // ((45-1)/20)+1 = 3, 40 rows give 2, and zero rows give 0 pages instead of 1.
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
        /// Each optional filter goes through gsClauseAnd with a flag, so an empty parameter adds
        /// nothing; sTable is put in front of the two date conditions only.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo,
                                   string sParams,
                                   string sTable = "")
        {
            string sClause = "";
            string sValue;

            //Stammdaten
            sValue = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDateFrom");
            // A value that gbDate rejects adds no condition; both date bounds are inclusive.
            if (Sys.Tools.DataTypeFunctions.gbDate(sValue))
            {
                DateTime dDate = Sys.Tools.DataTypeFunctions.gdtCDate(sValue);

                sClause = Sys.Data.DataTools.gsClauseAnd(sClause, sTable + "SC.ContactDate>=" + Sys.Data.DataTools.gsDate2Sql(dDate));
            }

            sValue = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDateTo");

            if (Sys.Tools.DataTypeFunctions.gbDate(sValue))
            {
                DateTime dDate = Sys.Tools.DataTypeFunctions.gdtCDate(sValue);

                sClause = Sys.Data.DataTools.gsClauseAnd(sClause, sTable + "SC.ContactDate<=" + Sys.Data.DataTools.gsDate2Sql(dDate));
            }

            // Matchcode bounds compare A.Matchcode as text; the value passes through gsStr2Sql
            // before it is put into the SQL.
            sValue = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtMatchcodeFrom");
            sClause = Sys.Data.DataTools.gsClauseAnd(sClause,
                                                     "A.Matchcode>=" + Sys.Data.DataTools.gsStr2Sql(sValue),
                                                     sValue.bIsNotNullOrEmpty());

            sValue = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtMatchcodeTo");
            sClause = Sys.Data.DataTools.gsClauseAnd(sClause,
                                                     "A.Matchcode<=" + Sys.Data.DataTools.gsStr2Sql(sValue),
                                                     sValue.bIsNotNullOrEmpty());

            sValue = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboContactTopic");
            sClause = Sys.Data.DataTools.gsClauseAnd(sClause, 
                                                     "SC.ContactTopic=" + Sys.Data.DataTools.gsStr2Sql(sValue),
                                                     sValue.bIsNotNullOrEmpty());

            sValue = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboContactType");
            sClause = Sys.Data.DataTools.gsClauseAnd(sClause,
                                                     "SC.ContactType=" + Sys.Data.DataTools.gsStr2Sql(sValue),
                                                     sValue.bIsNotNullOrEmpty());

            sValue = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboContactResult");
            sClause = Sys.Data.DataTools.gsClauseAnd(sClause,
                                                     "SC.ContactResult=" + Sys.Data.DataTools.gsStr2Sql(sValue),
                                                     sValue.bIsNotNullOrEmpty());

            sValue = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtRepresentativeID");
            sClause = Sys.Data.DataTools.gsClauseAnd(sClause,
                                                     "SC.RepresentativeID=" + Sys.Data.DataTools.gsStr2Sql(sValue),
                                                     sValue.bIsNotNullOrEmpty());

            // Any non-empty chkIsPlanned value selects planned visits (-1) and an empty one only
            // unplanned visits (0), so one run never shows both kinds.
            bool bIsPlanned = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkIsPlanned").bIsNotNullOrEmpty();
            if(bIsPlanned)
                sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "V.IsPlanned=-1");
            else
                sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "V.IsPlanned=0");

            // The visit-type condition is appended by hand, with a leading AND only when earlier
            // conditions exist. SCTY is outer-joined, so a contact without a type has a null
            // IsVisit and fails this test.
            if (sClause.bIsNotNullOrEmpty())
                sClause += " AND SCTY.IsVisit=-1 ";
            else
                sClause += " SCTY.IsVisit=-1 ";

            //Minimumsrechte
            string sEntityClause = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Representatives", "");

            // The permission clause names the full table, so its prefix is rewritten to the alias
            // used in the FROM before it is ANDed in; an empty clause adds no restriction.
            if (sEntityClause.bIsNotNullOrEmpty())
            {
                sEntityClause = Sys.Tools.StringFunctions.Replace(sEntityClause, "tdRepresentatives.", "R.", true);
                sClause = Sys.Data.DataTools.gsClauseAnd(sClause, sEntityClause);
            }

            sEntityClause = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "SalesContacts", "");

            if (sEntityClause.bIsNotNullOrEmpty())
            {
                sEntityClause = Sys.Tools.StringFunctions.Replace(sEntityClause, "tdSalesContacts.", "sc.", true);
                sClause = Sys.Data.DataTools.gsClauseAnd(sClause, sEntityClause);
            }

            sEntityClause = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Visits", "");

            if (sEntityClause.bIsNotNullOrEmpty())
            {
                sEntityClause = Sys.Tools.StringFunctions.Replace(sEntityClause, "vwVisits.", "sc.", true);
                sClause = Sys.Data.DataTools.gsClauseAnd(sClause, sEntityClause);
            }

            return sClause;
        }
    }

}
