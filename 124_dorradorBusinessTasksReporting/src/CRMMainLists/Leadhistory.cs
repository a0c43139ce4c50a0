/*
 * Builds a paged report of lead transfers to partners, plus a group title that describes one lead,
 * as an implementation of IRptInterface. Every filter value is read out of the XML text sParams.
 * msGetClause and msGetOrder are shared by the group title, the body and the page count, so all
 * three see the same filter, permission check and sort order. Each body row carries L.AddressID as
 * RptGroupLead. gsGetRptInfoString takes an AddressID back as RptGroupValue and looks up that
 * lead's details.
 */
using System;
using System.Text.RegularExpressions;
using wfInterface = dorrador.BusinessTasks.Reporting.wfIRptInterface;
using wfData = dorrador.Sys.Data;
using wfSys = dorrador.Sys.Main;
using wfTools = dorrador.Sys.Tools;
using wfXml = dorrador.Sys.Xml;
using wfString = dorrador.Sys.Tools.StringFunctions;
using wfDatatools = dorrador.Sys.Data.DataTools;
using wfPermission = dorrador.Sys.Permissions.EntityPermissions;

namespace dorrador.BusinessTasks.Reporting.CRMMainLists
{
    /// <summary>
    /// Every member is an explicit interface implementation, so callers can reach the members only
    /// through an IRptInterface reference, not through a Leadhistory variable.
    /// </summary>
    public class Leadhistory : wfInterface.IRptInterface
    {

        string wfInterface.IRptInterface.gsGetRptCaption(wfData.ClientInfo oClientInfo, string sParams)
        {
            return dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Leadhistorie");
        }


        #region gsGetRptInfoString

        /// <summary>
        /// Only the group-title request produces text; every other info string kind returns an
        /// empty string without touching the database.
        /// </summary>
        string wfInterface.IRptInterface.gsGetRptInfoString(wfData.ClientInfo oClientInfo, string sParams, wfInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            int lEntityLeads;
            wfData.Recordset rs;
            string sSQLFields;
            string sSQLTables;
            string sSQLClause;
            string sSQLOrder;
            string sInfoString = "";

            // The clause and order come from the same helpers the body uses, so the lead looked up
            // here is subject to the same date, source, partner and permission filters.
            sSQLClause = msGetClause(oClientInfo, sParams);
            sSQLFields = "L.AddressID As EntityLeads, L.FirstContactDate,  LS.SourceDesc AS Herkunft, L.LeadDesc AS Beschreibung, A.Matchcode AS Matchcode";
            // Rows start from partners and their lead transfers, with the partner's address as
            // A_1. The lead and its address A come in through a nested join on LT.LeadID. The
            // states and sources are attached as optional lookups.
            sSQLTables = " tdPartners P INNER JOIN " + " tdLeadTransfers LT ON P.PartnerID = LT.PartnerID INNER JOIN " + " tdAddresses A_1 ON P.AddressID = A_1.AddressID LEFT OUTER JOIN " + " tdLeadTransferStates LTST ON LT.TransferState = LTST.StateID LEFT OUTER JOIN " + " tdLeads L INNER JOIN " + " tdAddresses A ON L.AddressID = A.AddressID ON LT.LeadID = L.LeadID LEFT OUTER JOIN " + " tdLeadStates LST ON L.LeadState = LST.StateID LEFT OUTER JOIN " + " tdLeadSources LS ON L.LeadSource = LS.SourceID ";
            sSQLOrder = msGetOrder(sParams);
            if (nInfoString == wfInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                // The group value arrives as XML text and is converted to an int before it is
                // compared with L.AddressID, the same column the body returns as RptGroupLead.
                lEntityLeads = wfTools.DataTypeFunctions.glCInt(wfXml.XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", ""));
                // A trailing " AND " is added only when a filter exists, so with no filters the
                // AddressID condition stands alone as the whole clause.
                if (wfData.Extensions.bIsNotNullOrEmpty(sSQLClause))
                    sSQLClause = sSQLClause + " AND ";
                rs = wfData.DataMethods.grsGetDBRecordset(oClientInfo, sSQLFields, sSQLTables, sSQLClause + " L.AddressID=" + lEntityLeads, "", sSQLOrder, wfData.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // Only the first matching row is read; with no row the result stays empty. Labels
                // are appended even when the value is empty, giving for example "$EntityLeads$
                // Erstkontaktdatum: , Herkunft: Messe , Bezeichnung: ..." with the date missing.
                if (!rs.EOF)
                {
                    sInfoString = "$EntityLeads$";
                    sInfoString += dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, " Erstkontaktdatum:");
                    if (wfData.Extensions.bIsNotNullOrEmpty(rs.get_Fields("FirstContactDate").sValue))
                        sInfoString = sInfoString + " " + rs.get_Fields("FirstContactDate").ToString();

                    sInfoString += dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, " , Herkunft:");
                    if (wfData.Extensions.bIsNotNullOrEmpty(rs.get_Fields("Herkunft").sValue))
                        sInfoString = sInfoString + " " + rs.get_Fields("Herkunft").ToString();

                    sInfoString += dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, " , Bezeichnung:");
                    if (wfData.Extensions.bIsNotNullOrEmpty(rs.get_Fields("Beschreibung").sValue))
                        sInfoString = sInfoString + " " + rs.get_Fields("Beschreibung").ToString();

                    sInfoString += dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, " , Kurzbezeichnung:");
                    if (wfData.Extensions.bIsNotNullOrEmpty(rs.get_Fields("Matchcode").sValue))
                        sInfoString = sInfoString + " " + rs.get_Fields("Matchcode").ToString();

                }
                // The recordset is closed whether or not a row was found.
                rs.Close();
            }

            return sInfoString;
        }


        #endregion


        #region goGetRptHeader

        wfInterface.clsRptHeader wfInterface.IRptInterface.goGetRptHeader(wfData.ClientInfo oClientInfo, string sParams)
        {

            // The header has five items, while grsGetRptBody selects six columns; RptGroupLead
            // gets no header item.
            var oHeader = new wfInterface.clsRptHeader();
            oHeader.gAddItem("50", "Leadnummer", wfInterface.PublicEnums.wfEnumAligns.wfaeNone, "", 0);
            oHeader.gAddItem("25", "Weiterleitungsdatum", wfInterface.PublicEnums.wfEnumAligns.wfaeNone, "", 0);
            oHeader.gAddItem("50", "Partner-Leadstatus", wfInterface.PublicEnums.wfEnumAligns.wfaeNone, "", 0);
            oHeader.gAddItem("150", "Partnerergebnis", wfInterface.PublicEnums.wfEnumAligns.wfaeNone, "", 0);
            oHeader.gAddItem("150", "Partner", wfInterface.PublicEnums.wfEnumAligns.wfaeNone, "", 0);

            oHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            return oHeader;


        }
        #endregion


        #region grsGetRptBody

        wfData.Recordset wfInterface.IRptInterface.grsGetRptBody(wfData.ClientInfo oClientInfo, string sParams, int lPage)
        {
            wfData.Recordset rs;
            string sSQLFields;
            string sSQLTables;
            string sSQLClause;
            string sSQLOrder;
            string sPageSize;

            // The page size comes from the reporting page-size setting, the same one
            // glGetRptPageCount divides by, so page numbers agree between the two.
            sPageSize = Convert.ToString(dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, wfSys.PublicEnums.wfEnumPageSize.wfPageSizeReporting));

            // Result is converted to nvarchar so that the column holds text and can take the
            // translated words written into it in the loop below.
            sSQLFields = "L.LeadNumber AS Leadnummer, LT.TransferDate AS Weiterleitungsdatum, " + " LTST.StateDesc AS Weiterleitungsstatus, " + " Convert(nvarchar,LT.Result) AS Ergebnis, A_1.Matchcode AS Partner, L.AddressID AS RptGroupLead";
            sSQLTables = " tdPartners P INNER JOIN " + " tdLeadTransfers LT ON P.PartnerID = LT.PartnerID INNER JOIN " + " tdAddresses A_1 ON P.AddressID = A_1.AddressID LEFT OUTER JOIN " + " tdLeadTransferStates LTST ON LT.TransferState = LTST.StateID LEFT OUTER JOIN " + " tdLeads L INNER JOIN " + " tdAddresses A ON L.AddressID = A.AddressID ON LT.LeadID = L.LeadID LEFT OUTER JOIN " + " tdLeadStates LST ON L.LeadState = LST.StateID LEFT OUTER JOIN " + " tdLeadSources LS ON L.LeadSource = LS.SourceID ";
            sSQLClause = msGetClause(oClientInfo, sParams);
            sSQLOrder = msGetOrder(sParams);

            // The empty group argument means no GROUP BY, so each lead transfer row is one report
            // row. This matches the "*" count in glGetRptPageCount.
            rs = wfData.DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, Convert.ToInt32(sPageSize), sSQLFields, sSQLTables, sSQLClause, "", sSQLOrder, wfData.PublicEnums.wfEnumDataSources.wfDataSourceData);

            while (!rs.EOF)
            {
                // Result codes 0, 1 and 2 become the translated words for open, won and lost. Any
                // other value is left as the raw number text.
                if (rs["Ergebnis"].lValue == 0)
                    rs["Ergebnis"].Value = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "offen");
                else if (rs["Ergebnis"].lValue == 1)
                    rs["Ergebnis"].Value = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Gewonnen");
                else if (rs["Ergebnis"].lValue == 2)
                    rs["Ergebnis"].Value = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Verloren");

                rs.MoveNext();
            }

            // The loop leaves the recordset at EOF, so it is rewound before it is returned,
            // letting the caller read from the first row.
            rs.MoveFirst();
            return rs;


        }
        #endregion


        #region goGetRptFooter

        wfInterface.clsRptFooter wfInterface.IRptInterface.goGetRptFooter(wfData.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            // This report has no overall footer.
            return null;
        }
        #endregion


        #region goGetRptGroupFooter

        wfInterface.clsRptFooter wfInterface.IRptInterface.goGetRptGroupFooter(wfData.ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // No footer is produced after each group.
            return null;
        }
        #endregion


        #region glGetRptPageCount

        int wfInterface.IRptInterface.glGetRptPageCount(wfData.ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lRecordCount, lPageSize;
            string sSQLClause;
            string sSQLTables;

            sSQLClause = msGetClause(oClientInfo, sParams);
            sSQLTables = " tdPartners P INNER JOIN " + " tdLeadTransfers LT ON P.PartnerID = LT.PartnerID INNER JOIN " + " tdAddresses A_1 ON P.AddressID = A_1.AddressID LEFT OUTER JOIN " + " tdLeadTransferStates LTST ON LT.TransferState = LTST.StateID LEFT OUTER JOIN " + " tdLeads L INNER JOIN " + " tdAddresses A ON L.AddressID = A.AddressID ON LT.LeadID = L.LeadID LEFT OUTER JOIN " + " tdLeadStates LST ON L.LeadState = LST.StateID LEFT OUTER JOIN " + " tdLeadSources LS ON L.LeadSource = LS.SourceID ";
            // The counting query must keep the same tables and clause as grsGetRptBody, or the
            // page count would not match the rows actually paged.
            lRecordCount = wfData.DataMethods.glGetDBCount(oClientInfo, sSQLTables, sSQLClause, "*", wfData.PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (lRecordCount > 0)
            {
                lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, wfSys.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // The division rounds up: with 45 rows and a page size of 20, (45 - 1) / 20 + 1 =
                // 2 + 1 = 3 pages. With exactly 40 rows, 39 / 20 + 1 = 2 pages.
                return (lRecordCount - 1) / lPageSize + 1;
            }
            else
                return 0;


        }
        #endregion


        #region msGetOrder

        private string msGetOrder(string sParams)
        {
            // An empty or missing cboOrder is returned as is, which leaves the query without a
            // sort order.
            string sOrder = wfXml.XmlFunctions.gsGetXMLText(sParams, "cboOrder");
            if (string.IsNullOrEmpty(sOrder))
                return sOrder;
            const string sTerm = @"[\w\.\[\]]+(\s+(ASC|DESC))?";
            // The order is accepted only as a comma-separated list of names made of letters,
            // digits, underscores, dots and brackets, each optionally followed by ASC or DESC in
            // any case. "L.LeadNumber desc, [LT].TransferDate" passes, while anything with
            // parentheses or semicolons yields "".
            if (Regex.IsMatch(sOrder, @"^\s*" + sTerm + @"(\s*,\s*" + sTerm + @")*\s*$", RegexOptions.IgnoreCase))
                return sOrder;
            return "";
        }
        #endregion


        #region msGetClause

        private string msGetClause(wfData.ClientInfo oClientInfo, string sParams, string sTable = "")
        {
            string sSQLClause = "";
            // A date bound is added only when the input parses as a date; text that is not a date
            // is dropped with no error, and that side of the range stays open.
            string sInput = wfXml.XmlFunctions.gsGetXMLText(sParams, "txtFirstContactDateFrom");
            DateTime dtDate;

            if (wfTools.DataTypeFunctions.gbDate(sInput))
            {
                dtDate = wfTools.DataTypeFunctions.gdtCDate(sInput);
                sSQLClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sSQLClause, sTable + "L.FirstContactDate>=" + wfDatatools.gsDate2Sql(dtDate));
            }

            sInput = wfXml.XmlFunctions.gsGetXMLText(sParams, "txtFirstContactDateTo");
            if (wfTools.DataTypeFunctions.gbDate(sInput))
            {
                dtDate = wfTools.DataTypeFunctions.gdtCDate(sInput);
                sSQLClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sSQLClause, sTable + "L.FirstContactDate<=" + wfDatatools.gsDate2Sql(dtDate));
            }

            sInput = wfXml.XmlFunctions.gsGetXMLText(sParams, "txtLeadSource");
            // The third argument makes gsClauseAnd add the condition only when the input is
            // non-empty, so an absent source or partner filter leaves the clause unchanged.
            sSQLClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sSQLClause, "L.LeadSource=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sInput), dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sInput));

            sInput = wfXml.XmlFunctions.gsGetXMLText(sParams, "txtPartnerID");
            sSQLClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sSQLClause, "LT.PartnerID=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sInput), dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sInput));

            // Rechteprüfungs-Klausel hinzufügen

            string sPermissionClause = wfPermission.gsGetEntityPermissionClause(oClientInfo, "Addresses");
            if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sPermissionClause))
            {
                // The permission clause names the table tdAddresses, but in this query the lead's
                // address is joined under an alias. References are rewritten to "a." so they apply
                // to that address, not to the partner address A_1.
                sPermissionClause = wfString.Replace(sPermissionClause, "tdAddresses.", "a.", true);
                sSQLClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sSQLClause, sPermissionClause);
            }

            return sSQLClause;
        }
        #endregion

    }
}
