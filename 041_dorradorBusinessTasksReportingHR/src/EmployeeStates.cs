/*
 * Produces a paged report of contract rows from tdHRMBatchNumbers, each joined to its personal
 * service agency and employment sub-office and extended with employee counts per state. Every
 * method reads its filter and option values from the same XML parameter string. The date range and
 * PSAID filter must be built alike in grsGetRptBody and glGetRptPageCount so that the page count
 * matches the rows fetched. grsGetRptBody selects eight placeholder columns and then fills them
 * row by row with separate count queries, and goGetRptHeader supplies headings whose order must
 * track the selected columns. When grouping is on, gsGetRptInfoString turns the group value, a
 * PSAID, into a title line.
 */
using System;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;

namespace dorrador.BusinessTasks.Reporting.HRM
{
    /// <summary>
    /// Has no fields, so every call rebuilds its SQL from sParams and no state carries over between
    /// calls.
    /// </summary>
    public class EmployeeStates : IRptInterface
    {
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Personalmanagement - Mitarbeiterstatus");
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // Only the group title request has content; any other info string request gets an
            // empty string.
            if (nInfoString == dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                string sGroup = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue");
                // An empty group value skips both lookups and falls through to the empty string.
                if (sGroup.bIsNotNullOrEmpty())
                {
                    // The group value goes through glCInt before it enters the condition, and name
                    // and number are fetched in two separate lookups on the same PSAID.
                    string sPSAName = DataMethods.gsGetDBValue(oClientInfo, "PSAName", "tdHRMPersonalServiceAgencies", "PSAID=" + sGroup.glCInt().ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    string sPSANumber = DataMethods.gsGetDBValue(oClientInfo, "PSANumber", "tdHRMPersonalServiceAgencies", "PSAID=" + sGroup.glCInt().ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // The title is an inline HTML table with two borderless 200px cells, one for
                    // the translated name label with the name and one for the translated number
                    // label with the number.
                    return "<table style='border:none'><tr><td width=200px style='border:none'>" +
                                 "<b>" + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "PSA-Name") + ":&nbsp;" + sPSAName + "</b></td>" +
                                 "<td width=200px style='border:none'><b>" + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "PSA-Nummer") + ":&nbsp;" + sPSANumber + "</b></td></TR></table>";
                }
            }
            return "";
        }

        /// <summary>
        /// Each gAddItem adds a heading with a width and an alignment. The last eight headings line
        /// up, in order, with the eight placeholder columns grsGetRptBody fills: the contract's
        /// EmployeeCount, the total, then the counts for states 0 to 5.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader = new clsRptHeader();
            oRptHeader.gAddItem("50", "Vertragsnr", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.LEFT);
            oRptHeader.gAddItem("50", "Vertragsbeginn", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.LEFT);
            oRptHeader.gAddItem("50", "Vertragsende", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.LEFT);
            oRptHeader.gAddItem("50", "PSA-Nr.", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.LEFT);
            oRptHeader.gAddItem("50", "Arbeitsamt-Nr.", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.LEFT);
            oRptHeader.gAddItem("100", "Anz. LAN lt.Vertrag", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.LEFT);
            oRptHeader.gAddItem("100", "dem Vertrag zugeordnet", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.LEFT);
            oRptHeader.gAddItem("50", "nicht vergeben", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.LEFT);
            oRptHeader.gAddItem("50", "aktiv", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.LEFT);
            oRptHeader.gAddItem("50", "Bewerber", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.LEFT);
            oRptHeader.gAddItem("50", "Vermittelt", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.LEFT);
            oRptHeader.gAddItem("50", "ausgeschieden", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.LEFT);
            oRptHeader.gAddItem("50", "gekündigt", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.LEFT);
            // Translation runs once over all added descriptions, so any new heading must be added
            // before this call.
            oRptHeader.gbTranslateDescriptions(oClientInfo);
            return oRptHeader;
        }

        /// <summary>
        /// Builds the SQL from the parameters, fetches page lPage, then fills the placeholder
        /// columns of each fetched row. Each row costs seven further database calls: one
        /// EmployeeCount lookup and six state counts.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
           
            Recordset oRs;
            string sSql;
            string sOrder = "";
            string sLinkCondition = "";
            // This is the same page-size setting glGetRptPageCount divides by, which keeps the
            // page count consistent with the pages fetched here.
            int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            short lGroup, lOrder;
            string sDateFrom;
            string sDateTo;

    

            sDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom");
            sDateTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo");

            // A "to" date without a time is moved to 23:59:59 of that day, so contracts ending on
            // that day still pass the EndDate <= filter. A value that already contains a colon is
            // kept as typed.
            if (sDateTo.bIsNotNullOrEmpty() && StringFunctions.InStr(1, sDateTo, ":") == 0)
                sDateTo += " 23:59:59";

            // sLinkCondition first holds the raw PSAID text and is overwritten below with the SQL
            // condition built from it.
            sLinkCondition = XmlFunctions.gsGetXMLText(sParams, "txtPSAID");

            // lGroup above 0 adds the RptGroupPlanning column and lGroup 1 adds the GROUP BY;
            // lOrder picks the sort column.
            lGroup = Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboGroup"));
            lOrder = Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboOrder"));

            // Column order matters here: with grouping, RptGroupPlanning comes first and shifts
            // every later index by one. The eight literals at the end (0, '0' and six more zeros)
            // are placeholders overwritten in the loop below. They sit at indexes 9 to 16
            // ungrouped and 10 to 17 grouped.
            sSql = "SELECT " + BasicFunctions.IIf(lGroup > 0, " tdHRMBatchNumbers.PSAID as RptGroupPlanning, ", "") +
                   " tdHRMBatchNumbers.BatchNumberID as HIDDENBatchNumberID, tdHRMBatchNumbers.BatchNumberID as ENTITYHRMBatchNumbers," +
                   " tdHRMBatchNumbers.BatchNumber, tdHRMBatchNumbers.StartDate, tdHRMBatchNumbers.EndDate, " +
                   " tdHRMPersonalServiceAgencies.PSAID AS ENTITYPersonalServiceAgencies , tdHRMPersonalServiceAgencies.PSANumber, " +
                   " tdEmploymentSubOffices.EmploymentSubOfficeID AS ENTITYEmploymentSubOffices, tdEmploymentSubOffices.EmploymentSubOfficeNumber, 0,'0',0,0,0,0,0,0 " +     // Summenfelder
                   " FROM tdHRMBatchNumbers LEFT JOIN tdHRMPersonalServiceAgencies ON tdHRMBatchNumbers.PSAID = tdHRMPersonalServiceAgencies.PSAID" +
                   " LEFT JOIN tdEmploymentSubOffices ON tdHRMBatchNumbers.EmploymentSubOfficeID = tdEmploymentSubOffices.EmploymentSubOfficeID" +
                   " LEFT JOIN tdAddresses ON tdEmploymentSubOffices.AddressID = tdAddresses.AddressID";

            // Each present filter is joined with AND only when a condition already exists. Every
            // piece starts with a space, so " WHERE" + sLinkCondition stays valid; PSAID 7 plus a
            // from date gives " tdHRMBatchNumbers.PSAID =7 AND tdHRMBatchNumbers.StartDate >=…".
            if (sLinkCondition.bIsNotNullOrEmpty())
                sLinkCondition = " tdHRMBatchNumbers.PSAID =" + sLinkCondition.glCInt().ToString();
            
            if (sDateFrom.bIsNotNullOrEmpty())
            {
                if (sLinkCondition.bIsNotNullOrEmpty())
                    sLinkCondition += " AND tdHRMBatchNumbers.StartDate >=" + sDateFrom.gsDateTime2Sql();
                else
                    sLinkCondition += " tdHRMBatchNumbers.StartDate >=" + sDateFrom.gsDateTime2Sql();
            }

            if (sDateTo.bIsNotNullOrEmpty())
            {
                if (sLinkCondition.bIsNotNullOrEmpty())
                    sLinkCondition += " AND tdHRMBatchNumbers.EndDate <=" + sDateTo.gsDateTime2Sql();
                else
                    sLinkCondition += " tdHRMBatchNumbers.EndDate <=" + sDateTo.gsDateTime2Sql();
            }

            // With no filters no WHERE is added, and every contract row is read.
            if (sLinkCondition.bIsNotNullOrEmpty())
                sSql += " WHERE" + sLinkCondition;
                        
            // Only lGroup 1 adds a GROUP BY; any other value above 0 still selects
            // RptGroupPlanning but without grouping.
            switch (lGroup)
            {
                case 1:
                    sSql += " Group BY " + 
                        " tdHRMBatchNumbers.PSAID, " +
			            " tdHRMPersonalServiceAgencies.PSANumber, " +
			            " tdHRMPersonalServiceAgencies.PSAName, " +
			            " tdHRMPersonalServiceAgencies.PSAID ," +
			            " tdHRMPersonalServiceAgencies.Competence, " +
			            " tdEmploymentSubOffices.EmploymentSubOfficeNumber, " +
			            " tdEmploymentSubOffices.EmploymentSubOfficeID ," +
			            " tdEmploymentSubOffices.EmploymentSubOfficeDesc, " +
			            " tdAddresses.City, tdHRMBatchNumbers.BatchNumber, " +
			            " tdHRMBatchNumbers.StartDate, tdHRMBatchNumbers.EndDate ," + 
                        " tdHRMBatchNumbers.BatchNumberID";     
                    break;
                default:
                    break;
            }

            // lOrder 1 to 3 pick the sort column. Any other value leaves sOrder empty, so no ORDER
            // BY is added.
            switch (lOrder)
            {
                case 1:
                    sOrder = "tdHRMBatchNumbers.BatchNumber";
                    break;
                case 2:
                    sOrder = "tdHRMBatchNumbers.PSAID";
                    break;
                case 3:
                    sOrder = "tdEmploymentSubOffices.EmploymentSubOfficeNumber";
                    break;
                default:
                    break;
            }
            if (sOrder.bIsNotNullOrEmpty())
                sSql += " ORDER BY " + sOrder;
            // Only the rows of page lPage are fetched, using the page size read above.
            oRs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize.glCInt(), sSql);

            int BatchnumberID_Position;
            int EmployeeStates0_Position;
            
            // HIDDENBatchNumberID is at index 0 ungrouped and at index 1 grouped; the first
            // placeholder is at 9 or 10. These numbers must change whenever a column is added or
            // moved in the SELECT above.
            if (lGroup != 0)
            {
                BatchnumberID_Position = 10;
                EmployeeStates0_Position = 1;
            }
            else
            {
                BatchnumberID_Position = 9;
                EmployeeStates0_Position = 0;
            }
            // Per row, offset +0 gets the contract's EmployeeCount, +2 to +7 get counts of
            // tdEmployees for this contract by EmployeeState, and +1 gets the total of those six
            // counts.
            while (!oRs.EOF)
            {
                oRs.get_Fields(BatchnumberID_Position).Value = DataMethods.glGetDBValue(oClientInfo, "EmployeeCount", "tdHRMBatchNumbers", "BatchnumberID=" + oRs.get_Fields(EmployeeStates0_Position).sValue, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // State 0 and a NULL state are counted together, so employees without a state land
                // in the same column.
                oRs.get_Fields(BatchnumberID_Position + 2).Value = DataMethods.glGetDBCount(oClientInfo, "tdEmployees", "BatchNumberID=" + oRs.get_Fields(EmployeeStates0_Position).sValue + " AND (EmployeeState =0 OR EmployeeState is NULL) ");
                oRs.get_Fields(BatchnumberID_Position + 3).Value = DataMethods.glGetDBCount(oClientInfo, "tdEmployees", "BatchNumberID=" + oRs.get_Fields(EmployeeStates0_Position).sValue + " AND (EmployeeState =1) ");
                oRs.get_Fields(BatchnumberID_Position + 4).Value = DataMethods.glGetDBCount(oClientInfo, "tdEmployees", "BatchNumberID=" + oRs.get_Fields(EmployeeStates0_Position).sValue + " AND (EmployeeState =2) ");
                // States 3, 4 and 5 count only employees whose ExitDate is on or after the
                // client's booking date; states 0 to 2 have no date condition.
                oRs.get_Fields(BatchnumberID_Position + 5).Value = DataMethods.glGetDBCount(oClientInfo, "tdEmployees", "BatchNumberID=" + oRs.get_Fields(EmployeeStates0_Position).sValue + " AND (EmployeeState =3) AND ExitDate>=" + DataTools.gsDate2Sql( oClientInfo.oClientProperties.dtBookingDate));
                oRs.get_Fields(BatchnumberID_Position + 6).Value = DataMethods.glGetDBCount(oClientInfo, "tdEmployees", "BatchNumberID=" + oRs.get_Fields(EmployeeStates0_Position).sValue + " AND (EmployeeState =4) AND ExitDate>=" + DataTools.gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate));
                oRs.get_Fields(BatchnumberID_Position + 7).Value = DataMethods.glGetDBCount(oClientInfo, "tdEmployees", "BatchNumberID=" + oRs.get_Fields(EmployeeStates0_Position).sValue + " AND (EmployeeState =5) AND ExitDate>=" + DataTools.gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate));
                // This must run after +2 to +7 are set, because it reads them back. Counts of 2,
                // 5, 1, 0, 0 and 3 for states 0 to 5 put 11 into the '0' column at +1.
                oRs.get_Fields(BatchnumberID_Position + 1).Value = oRs.get_Fields(BatchnumberID_Position + 2).lValue + oRs.get_Fields(BatchnumberID_Position + 3).lValue + oRs.get_Fields(BatchnumberID_Position + 4).lValue + oRs.get_Fields(BatchnumberID_Position + 5).lValue + oRs.get_Fields(BatchnumberID_Position + 6).lValue + oRs.get_Fields(BatchnumberID_Position + 7).lValue;
                oRs.MoveNext();
            }
            // Rewinds after the fill loop so the caller reads the page from its first row.
            oRs.MoveFirst();
            return oRs;
        }

        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            //Zwingend vorhandene Methode, die hier nix tun muss
            return null;
        }

        /// <summary>
        /// Returns null; no group footer is built for this report.
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// Counts the filtered contracts and converts the count to pages with the reporting page
        /// size. The filter parsing repeats the body's, so both cover the same contracts.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lCount;
            int lPageSize;
            string sDateFrom;
            string sDateTo;
            string sLinkCondition;
            string sSql;

            sDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom");
            sDateTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo");

            if (sDateTo.bIsNotNullOrEmpty() && StringFunctions.InStr(1, sDateTo, ":") == 0)
                sDateTo += " 23:59:59";

            sLinkCondition = XmlFunctions.gsGetXMLText(sParams, "txtPSAID");

            // This count uses the same left joins as the body, so contracts without a PSA, a
            // sub-office or an address are counted too.
            sSql = "SELECT COUNT(*) FROM tdHRMBatchNumbers LEFT JOIN tdHRMPersonalServiceAgencies ON tdHRMBatchNumbers.PSAID = tdHRMPersonalServiceAgencies.PSAID" +
                    " LEFT JOIN tdEmploymentSubOffices ON tdHRMBatchNumbers.EmploymentSubOfficeID = tdEmploymentSubOffices.EmploymentSubOfficeID" +
                    " LEFT JOIN tdAddresses ON tdEmploymentSubOffices.AddressID = tdAddresses.AddressID" +
                    " WHERE 1=1" +
                    BasicFunctions.IIf( sDateFrom.bIsNotNullOrEmpty(), " AND tdHRMBatchNumbers.StartDate >=" + sDateFrom.gsDateTime2Sql(),"") +
                    BasicFunctions.IIf( sDateTo.bIsNotNullOrEmpty(), " AND tdHRMBatchNumbers.EndDate <=" + sDateTo.gsDateTime2Sql(), "") +
                    BasicFunctions.IIf( sLinkCondition.bIsNotNullOrEmpty(), " AND tdHRMBatchNumbers.PSAID =" + sLinkCondition.glCInt().ToString(),"");
            Recordset oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
            // COUNT(*) returns a single row, so the total is read from field 0.
            lCount = oRs.get_Fields(0).lValue;

            if (lCount > 0)
            {
                lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // The integer division rounds up: 45 rows at 20 per page give (44 / 20) + 1 = 3,
                // and 40 rows give (39 / 20) + 1 = 2. Zero rows return 0 without any division.
                return ((lCount - 1) / lPageSize) + 1;
            }
            else
                return 0;
        }
        //----------------------------------------------------------------------------------------
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            return "";
        }
    }
}
