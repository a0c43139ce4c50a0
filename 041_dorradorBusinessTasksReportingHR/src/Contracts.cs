/*
 * Builds a paged report of HR contracts (batch numbers), each row joined to its personal service
 * agency, employment sub-office and that office's address city. The report framework calls the
 * members of this class: caption, header, info strings, page count, body pages and footers. The
 * body and the page count each build their own SQL from the same XML parameters: optional PSA ID,
 * date-from and date-to. The page count must use the same filters as the body so that the pages it
 * reports match the pages the body can return. Grouping and ordering are driven by the cboGroup
 * and cboOrder combo values.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Reporting.HRM
{
    public class Contracts : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
    {
            public string gsGetRptCaption(Sys.Data.ClientInfo oClientInfo, string sParams)
            {
                return Sys.Main.Dictionary.gsTranslate(oClientInfo, "Personalmanagement - Verträge");
            }

            /// <summary>
            /// Only the group-title request produces text. The PSA ID comes from the RptGroupValue
            /// element the framework puts into sParams for the current group, and any other info
            /// string, or an empty ID, yields an empty string.
            /// </summary>
            public string gsGetRptInfoString(Sys.Data.ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
            {
                if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
                {
                    var sPSAID = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "RptGroupValue");

                    if (sPSAID.bIsNotNullOrEmpty())
                    {

                        // Name and number are fetched with two separate single-value lookups on
                        // the same PSAID row. The ID is run through glCInt, so only an integer
                        // reaches the WHERE text.
                        var sPSAName = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "PSAName", "tdHRMPersonalServiceAgencies", $"PSAID={sPSAID.glCInt()}", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        var sPSANumber = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "PSANumber", "tdHRMPersonalServiceAgencies", $"PSAID={sPSAID.glCInt()}", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                        // Shows name and number side by side in a borderless two-cell HTML table,
                        // each with a translated label.
                        return $"<table style='border:none'><tr><td width=200px style='border:none'><b>{Sys.Main.Dictionary.gsTranslate(oClientInfo, "PSA-Name")}:&nbsp;{sPSAName}</b></td><td width=200px style='border:none'><b>{Sys.Main.Dictionary.gsTranslate(oClientInfo, "PSA-Nummer")}:&nbsp;{sPSANumber}</b></td></TR></table>";

                    }

                }

                return "";
            }

            public wfIRptInterface.clsRptHeader goGetRptHeader(Sys.Data.ClientInfo oClientInfo, string sParams)
            {

                // The nine header entries match, in the same order, the nine data columns the body
                // query selects after the optional group column.
                var oRptHeader = new wfIRptInterface.clsRptHeader();

                oRptHeader.gAddItem("*", "PSA", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft);
                oRptHeader.gAddItem("120", "PSA-Name", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft);
                oRptHeader.gAddItem("80", "PSA-Ort", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft);
                oRptHeader.gAddItem("50", "Arbeitsamt", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft);
                oRptHeader.gAddItem("110", "Arbeitsamt-Name", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft);
                oRptHeader.gAddItem("90", "Arbeitsamt-Ort", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft);
                oRptHeader.gAddItem("50", "Vertragsnr", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft);
                oRptHeader.gAddItem("50", "Vertragsbeginn", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft);
                oRptHeader.gAddItem("50", "Vertragsende", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft);

                // The captions are German dictionary keys, and this call swaps them for the
                // client's language before the header is returned.
                oRptHeader.gbTranslateDescriptions(oClientInfo);

                return oRptHeader;
            }


            public Sys.Data.Recordset grsGetRptBody(Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
            {

                Sys.Data.Recordset rs;
                string sSQL;
                // Database-Spezifische Daten
                string sClauseWhere = "";
                string sSQLOrderBy = "";

                // The reporting page size is shared with glGetRptPageCount, so both methods split
                // the rows at the same boundaries.
                var lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

                var sPSAID = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtPSAID", "");

                // cboGroup and cboOrder must hold numeric text, because Convert.ToInt16 throws a
                // FormatException on non-numeric input.
                var iGroupby = Convert.ToInt16(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboGroup", ""));
                var iOrderby = Convert.ToInt16(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", ""));
                // When grouping is on, the PSAID is selected first as RptGroupPlanning, ahead of
                // the nine displayed columns. The LEFT JOINs keep a contract even if its agency,
                // sub-office or address is missing; those columns are then NULL.
                sSQL = $"SELECT " +
                    $" {Sys.Tools.BasicFunctions.IIf(iGroupby > 0, " tdHRMBatchNumbers.PSAID as RptGroupPlanning, ", "")} " +
                    $" tdHRMPersonalServiceAgencies.PSANumber, " +
                    $" tdHRMPersonalServiceAgencies.PSAName, " +
                    $" tdHRMPersonalServiceAgencies.Competence, " +
                    $" tdEmploymentSubOffices.EmploymentSubOfficeNumber, " +
                    $" tdEmploymentSubOffices.EmploymentSubOfficeDesc, " +
                     $" tdAddresses.City, " +
                    $" tdHRMBatchNumbers.BatchNumber, tdHRMBatchNumbers.StartDate, tdHRMBatchNumbers.EndDate " +
                    $"FROM tdHRMBatchNumbers " +
                    $"LEFT JOIN tdHRMPersonalServiceAgencies ON tdHRMBatchNumbers.PSAID = tdHRMPersonalServiceAgencies.PSAID " +
                    $"LEFT JOIN tdEmploymentSubOffices ON tdHRMBatchNumbers.EmploymentSubOfficeID = tdEmploymentSubOffices.EmploymentSubOfficeID " +
                    $"LEFT JOIN tdAddresses ON tdEmploymentSubOffices.AddressID = tdAddresses.AddressID";

                // Each filter checks whether sClauseWhere already holds text. That decides whether
                // it must be joined with AND or can start the clause.
                if (sPSAID.bIsNotNullOrEmpty())
                     sClauseWhere = $" tdHRMBatchNumbers.PSAID ={sPSAID.glCInt()}";


                var sDateFrom = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDateFrom");
         
                if (sDateFrom.bIsNotNullOrEmpty())
                {
                    if (sClauseWhere.bIsNotNullOrEmpty())
                        sClauseWhere += $" AND tdHRMBatchNumbers.StartDate >={sDateFrom.gsDateTime2Sql()}";
                    else
                        sClauseWhere += $" tdHRMBatchNumbers.StartDate >={sDateFrom.gsDateTime2Sql()}";
                }

                var sDateTo = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDateTo");

                // A date-only upper bound gets the time 23:59:59 appended, so that contracts
                // ending later on that last day still pass the <= test. A value that already
                // contains a colon is taken as having a time and is left unchanged.
                if (sDateTo.bIsNotNullOrEmpty() && Sys.Tools.StringFunctions.InStr(1, sDateTo, ":") == 0)
                {
                    sDateTo = sDateTo + " 23:59:59";
                }

                if (sDateTo.bIsNotNullOrEmpty())
                {
                    if (sClauseWhere.bIsNotNullOrEmpty())
                        sClauseWhere += $" AND tdHRMBatchNumbers.EndDate <={sDateTo.gsDateTime2Sql()}";
                    else
                        sClauseWhere += $" tdHRMBatchNumbers.EndDate <={sDateTo.gsDateTime2Sql()}";
                }
                      // Every branch above starts its fragment with a space, so " WHERE" needs no
                      // trailing space of its own.
                      if (sClauseWhere.bIsNotNullOrEmpty())
                     sSQL += " WHERE" + sClauseWhere;

                switch (iGroupby)
                {
                    case 0:
                        // Keine Gruppenfelder
                        break;
                    case 1:
                        // The GROUP BY lists every selected column, including the PSAID used as
                        // the group value, so it removes duplicate rows without aggregating
                        // anything.
                        sSQL = sSQL + " Group BY  tdHRMBatchNumbers.PSAID,"
                                    + " tdHRMPersonalServiceAgencies.PSANumber, "
                                    + " tdHRMPersonalServiceAgencies.PSAName, "
                                    + " tdHRMPersonalServiceAgencies.Competence, "
                                    + " tdEmploymentSubOffices.EmploymentSubOfficeNumber, "
                                    + " tdEmploymentSubOffices.EmploymentSubOfficeDesc, "
                         +          " tdAddresses.City,"
                                    + " tdHRMBatchNumbers.BatchNumber, "
                                    + " tdHRMBatchNumbers.StartDate, tdHRMBatchNumbers.EndDate ";
                        break;
                }

                // For values other than 1 to 3, sSQLOrderBy stays empty and no ORDER BY is added.
                switch (iOrderby)
                {
                    case 1:
                        sSQLOrderBy = "tdHRMBatchNumbers.BatchNumber";
                        break;
                    case 2:
                        sSQLOrderBy = "tdHRMBatchNumbers.PSAID";
                        break;
                    case 3:
                        sSQLOrderBy = "tdEmploymentSubOffices.EmploymentSubOfficeNumber";
                        break;
                }
                // The ORDER BY is appended after any GROUP BY, which keeps the clause order valid
                // SQL.
                if (sSQLOrderBy.bIsNotNullOrEmpty())
                    sSQL = sSQL + " ORDER BY " + sSQLOrderBy;

                // Fetches only the requested page of lPageSize rows from the finished SQL text.
                rs = Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);

                return rs;

            }

            /// <summary>
            /// This report has no closing footer.
            /// </summary>
            public wfIRptInterface.clsRptFooter goGetRptFooter(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
            {
                return null;
            }

            /// <summary>
            /// Groups get no footer either.
            /// </summary>
            public wfIRptInterface.clsRptFooter goGetRptGroupFooter(Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
            {
                return null;
            }


            public int glGetRptPageCount(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
            {

                int l;
                int lPageSize;
                string sSQL;
                Sys.Data.Recordset rs;

                var sDateFrom = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDateFrom");

                var sDateTo = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDateTo");




                // Gives the upper date bound the same end-of-day completion as the body query, so
                // the count and the body filter the same rows.
                if(sDateTo.bIsNotNullOrEmpty() && Sys.Tools.StringFunctions.InStr(1, sDateTo, ":") == 0)
                {
                    sDateTo = sDateTo + " 23:59:59";
                }
                var sPSAID = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtPSAID", "");
                // WHERE 1=1 lets every optional filter start with AND, whichever filters are
                // present. No GROUP BY or ORDER BY is added, because only the row total matters
                // here.
                sSQL = "SELECT COUNT(*) FROM tdHRMBatchNumbers " +
                                 " LEFT JOIN tdHRMPersonalServiceAgencies ON tdHRMBatchNumbers.PSAID = tdHRMPersonalServiceAgencies.PSAID"+
                                 " LEFT JOIN tdEmploymentSubOffices ON tdHRMBatchNumbers.EmploymentSubOfficeID = tdEmploymentSubOffices.EmploymentSubOfficeID"+
                                 " LEFT JOIN tdAddresses ON tdEmploymentSubOffices.AddressID = tdAddresses.AddressID WHERE 1=1"
                                   + (sDateFrom.bIsNotNullOrEmpty() ? $" AND tdHRMBatchNumbers.StartDate >={sDateFrom.gsDateTime2Sql()}" : "")
                                    + (sDateTo.bIsNotNullOrEmpty() ? $" AND tdHRMBatchNumbers.EndDate <={sDateTo.gsDateTime2Sql()}" : "")
                                     + (sPSAID.bIsNotNullOrEmpty() ? $" AND tdHRMBatchNumbers.PSAID ={sPSAID.glCInt()}": "");
                  
               
                // Records gemäss Filterkriterien holen
                rs = Sys.Data.DataMethods.grsGetDBRecordsetDirect( oClientInfo, sSQL);
                // The query returns a single row, and its first column holds the count.
                l = rs[0].lValue;
                if (l > 0)
                {
                    lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                    // Integer division rounds up to whole pages. For example, 45 rows with a page
                    // size of 20 give (44 / 20) + 1 = 2 + 1 = 3 pages, and exactly 40 rows give 39
                    // / 20 + 1 = 2.
                    return (l - 1) / lPageSize + 1;
                }
                
                return 0;
                
            }

            private string msGetClause(Sys.Data.ClientInfo oClientInfo, string sParams)
            {
                string sClause = "";

                return sClause;
            }

        
    }
}
