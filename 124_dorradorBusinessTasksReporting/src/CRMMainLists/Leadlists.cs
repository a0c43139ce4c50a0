/*
 * Builds a paged report that lists leads with their address, source, state, result, sales
 * opportunity, representative, partner and memo, as an implementation of IRptInterface.
 * msGetClause turns the XML parameters in sParams into one WHERE clause, and both the body and the
 * page count use it. The body pages a grouped query and then replaces numeric result codes with
 * translated words. The page count counts distinct leads over the same joins. There is no group
 * title and there are no footers, and the sort order is fixed to the first contact date.
 */
using System;
using wfInterface = dorrador.BusinessTasks.Reporting.wfIRptInterface;
using wfData = dorrador.Sys.Data;
using wfSys = dorrador.Sys.Main;
using wfTools = dorrador.Sys.Tools;
using wfXml = dorrador.Sys.Xml;
using wfString = dorrador.Sys.Tools.StringFunctions;
using wfPermission = dorrador.Sys.Permissions.EntityPermissions;

namespace dorrador.BusinessTasks.Reporting.CRMMainLists
{
/// <summary>
/// Every member is an explicit interface implementation, so callers can reach the members only
/// through an IRptInterface reference, not through a Leadlists variable.
/// </summary>
public class Leadlists : wfInterface.IRptInterface
{
string wfInterface.IRptInterface.gsGetRptCaption(wfData.ClientInfo oClientInfo, string sParams)
{
                            return dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Leadliste");
}

#region gsGetRptInfoString

string wfInterface.IRptInterface.gsGetRptInfoString(wfData.ClientInfo oClientInfo, string sParams, wfInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
{
                            // This report provides no info string of any kind, including no group
                            // title.
                            return "";
}
#endregion

#region goGetRptHeader

wfInterface.clsRptHeader wfInterface.IRptInterface.goGetRptHeader(wfData.ClientInfo oClientInfo, string sParams)
{

            var oHeader = new wfInterface.clsRptHeader();
            // The header has twelve items, while grsGetRptBody selects thirteen columns,
            // EntityLeads among them. The last item uses "*" in place of a numeric width.
            oHeader.gAddItem("50", "Leadnummer", wfInterface.PublicEnums.wfEnumAligns.wfaeNone, "", 0);
oHeader.gAddItem("100", "Erstkontaktdatum", wfInterface.PublicEnums.wfEnumAligns.wfaeNone, "", 0);
oHeader.gAddItem("150", "Kurzbezeichnung", wfInterface.PublicEnums.wfEnumAligns.wfaeNone, "", 0);
oHeader.gAddItem("50", "Adressnr.", wfInterface.PublicEnums.wfEnumAligns.wfaeNone, "", 0);
oHeader.gAddItem("150", "Beschreibung", wfInterface.PublicEnums.wfEnumAligns.wfaeNone, "", 0);
oHeader.gAddItem("50", "Herkunft", wfInterface.PublicEnums.wfEnumAligns.wfaeNone, "", 0);
oHeader.gAddItem("100", "Status", wfInterface.PublicEnums.wfEnumAligns.wfaeNone, "", 0);
oHeader.gAddItem("100", "Ergebnis", wfInterface.PublicEnums.wfEnumAligns.wfaeNone, "", 0);
oHeader.gAddItem("150", "Auftragschance", wfInterface.PublicEnums.wfEnumAligns.wfaeNone, "", 0);
oHeader.gAddItem("100", "Vertreter", wfInterface.PublicEnums.wfEnumAligns.wfaeNone, "", 0);
oHeader.gAddItem("100", "Partner", wfInterface.PublicEnums.wfEnumAligns.wfaeNone, "", 0);
oHeader.gAddItem("*", "Kommentar", wfInterface.PublicEnums.wfEnumAligns.wfaeNone, "", 0);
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
                            string sSQLGroup;
                            string sPageSize;
                            // The four labels are translated once, before the loop, and are then
                            // indexed directly by result code 0 to 3.
                            string[] asResult = new[] { "Offen", "Gewonnen", "Verloren", "Abgelaufen" };
                            dorrador.Sys.Main.Dictionary.gbTranslateArray(oClientInfo, ref asResult);

                            sPageSize = Convert.ToString(dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, wfSys.PublicEnums.wfEnumPageSize.wfPageSizeReporting));

                            // Result is converted to nvarchar so the column is text and can take
                            // the translated labels. Each expression here must appear unchanged in
                            // sSQLGroup, or the grouped query will not accept it.
                            sSQLFields = " L.AddressID AS EntityLeads, L.LeadNumber AS Leadnummer, L.FirstContactDate AS Erstkontaktdatum, " + " A.Matchcode AS Matchcode, a.AddressNumber, L.LeadDesc AS Beschreibung, " + " LS.SourceDesc AS Herkunft, " + " LST.StateDesc AS Status, CONVERT(nvarchar,L.Result) AS Ergebnis, SO.OpportunityDesc AS Auftragschance, " + " A_2.Matchcode AS Vertreter, A_1.Matchcode AS Partner, CONVERT(nvarchar(max),L.MemoText) as MemoText";
                            // The competitor join is optional and can give one row per competitor
                            // of a lead. The partner transfer is matched on both LeadID and
                            // TransferDate, so only the transfer dated like the lead's
                            // TransferDate is attached.
                            sSQLTables = "  tdLeads L INNER JOIN " + " tdAddresses A ON L.AddressID = A.AddressID LEFT OUTER JOIN " + " tdCompetitors C INNER JOIN " + " tdLeadCompetitors LC ON C.CompetitorID = LC.CompetitorID INNER JOIN " + " tdAddresses A_3 ON C.AddressID = A_3.AddressID ON L.LeadID = LC.LeadID LEFT OUTER JOIN " + " tdRepresentatives R INNER JOIN " + " tdAddresses A_2 ON R.AddressID = A_2.AddressID ON L.RepresentativeID = R.RepresentativeID LEFT OUTER JOIN " + " tdPartners P INNER JOIN " + " tdLeadTransfers LT ON P.PartnerID = LT.PartnerID INNER JOIN " + " tdAddresses A_1 ON P.AddressID = A_1.AddressID ON L.LeadID = LT.LeadID AND L.TransferDate = LT.TransferDate LEFT OUTER JOIN " + " tdSalesOpportunities SO ON L.OpportunityID = SO.OpportunityID LEFT OUTER JOIN " + " tdLeadStates LST ON L.LeadState = LST.StateID LEFT OUTER JOIN " + " tdLeadSources LS ON L.LeadSource = LS.SourceID ";
                            sSQLClause = msGetClause(oClientInfo, sParams);
                            // The order is fixed to the first contact date; unlike the lead
                            // history report, no cboOrder parameter is read here.
                            sSQLOrder = "L.FirstContactDate";
                            // Grouping by every selected expression collapses rows that differ
                            // only in columns not selected. An example is the same lead repeated
                            // once per competitor, because no competitor column is selected.
                            sSQLGroup = "L.AddressID, L.LeadNumber, L.FirstContactDate, " + " A.Matchcode, a.AddressNumber, L.LeadDesc, " + " LS.SourceDesc, " + " LST.StateDesc, CONVERT(nvarchar,L.Result), SO.OpportunityDesc, " + " A_2.Matchcode, A_1.Matchcode, CONVERT(nvarchar(max),L.MemoText)  ";

                            // The grouped query is paged with the reporting page size, the same
                            // setting glGetRptPageCount divides by.
                            rs = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, Convert.ToInt32(sPageSize), sSQLFields, sSQLTables, sSQLClause, sSQLGroup, sSQLOrder, wfData.PublicEnums.wfEnumDataSources.wfDataSourceData);
                            while (!rs.EOF)
                            {
                                // Only codes 0 to 3 are looked up, which also keeps the array
                                // index in range. For example, a Result of 2 becomes the
                                // translated "Verloren", while a 5 stays as the text "5".
                                if (rs["Ergebnis"].lValue >= 0 && rs["Ergebnis"].lValue <= 3)
                                    rs["Ergebnis"].Value = asResult[rs["Ergebnis"].lValue];
                                                            rs.MoveNext();
                            }

                            // The loop leaves the recordset at EOF, so it is rewound before being
                            // returned.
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
                            // Must match the joins in grsGetRptBody so that the filters on LC and
                            // LT resolve here too. It counts each lead once, as the GROUP BY there does.
                            sSQLTables = "  tdLeads L INNER JOIN " + " tdAddresses A ON L.AddressID = A.AddressID LEFT OUTER JOIN " + " tdCompetitors C INNER JOIN " + " tdLeadCompetitors LC ON C.CompetitorID = LC.CompetitorID INNER JOIN " + " tdAddresses A_3 ON C.AddressID = A_3.AddressID ON L.LeadID = LC.LeadID LEFT OUTER JOIN " + " tdRepresentatives R INNER JOIN " + " tdAddresses A_2 ON R.AddressID = A_2.AddressID ON L.RepresentativeID = R.RepresentativeID LEFT OUTER JOIN " + " tdPartners P INNER JOIN " + " tdLeadTransfers LT ON P.PartnerID = LT.PartnerID INNER JOIN " + " tdAddresses A_1 ON P.AddressID = A_1.AddressID ON L.LeadID = LT.LeadID AND L.TransferDate = LT.TransferDate LEFT OUTER JOIN " + " tdSalesOpportunities SO ON L.OpportunityID = SO.OpportunityID LEFT OUTER JOIN " + " tdLeadStates LST ON L.LeadState = LST.StateID LEFT OUTER JOIN " + " tdLeadSources LS ON L.LeadSource = LS.SourceID ";
                            // Example of the page arithmetic below: 21 distinct leads with a page
                            // size of 10 give (21 - 1) / 10 + 1 = 3 pages. No matching lead gives
                            // 0 pages, and the page size is then not read.
                            lRecordCount = dorrador.Sys.Data.DataMethods.glGetDBCount(oClientInfo, sSQLTables, sSQLClause, "DISTINCT L.LeadID", wfData.PublicEnums.wfEnumDataSources.wfDataSourceData);

                            if (lRecordCount > 0)
                            {
                                lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, wfSys.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                                return (lRecordCount - 1) / lPageSize + 1;
                            }

                            return 0;
}
#endregion

#region msGetClause

private string msGetClause(wfData.ClientInfo oClientInfo, string sParams, string sTable = "")
{
                            string sSQLClause = "";
                            // The lead number bounds are compared as values passed through
                            // gsStr2Sql. Each bound is added only when its input is non-empty, so
                            // either end of the range may stay open.
                            string sInput = wfXml.XmlFunctions.gsGetXMLText(sParams, "txtLeadNumberFromExt");
                            sSQLClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sSQLClause, sTable + "L.LeadNumber>=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sInput), dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sInput));
                            sInput = wfXml.XmlFunctions.gsGetXMLText(sParams, "txtLeadNumberToExt");
                            sSQLClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sSQLClause, sTable + "L.LeadNumber<=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sInput), dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sInput));
                            sInput = wfXml.XmlFunctions.gsGetXMLText(sParams, "txtFirstContactDateFrom");
                            // A date bound is added only when the input parses as a date; any
                            // other text is dropped with no error.
                            if (wfTools.DataTypeFunctions.gbDate(sInput))
                            {
                                var dtDate = wfTools.DataTypeFunctions.gdtCDate(sInput);
                                sSQLClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sSQLClause, sTable + "L.FirstContactDate>=" + dorrador.Sys.Data.DataTools.gsDate2Sql(dtDate));
                            }

                            sInput = wfXml.XmlFunctions.gsGetXMLText(sParams, "txtFirstContactDateTo");
                            if (wfTools.DataTypeFunctions.gbDate(sInput))
                            {
                                var dtDate = wfTools.DataTypeFunctions.gdtCDate(sInput);
                                sSQLClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sSQLClause, sTable + "L.FirstContactDate<=" + dorrador.Sys.Data.DataTools.gsDate2Sql(dtDate));
                            }

                            sInput = wfXml.XmlFunctions.gsGetXMLText(sParams, "txtLeadSource");
                            sSQLClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sSQLClause, "L.LeadSource=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sInput), dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sInput));
                            sInput = wfXml.XmlFunctions.gsGetXMLText(sParams, "txtLeadState");
                            sSQLClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sSQLClause, "L.LeadState=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sInput), dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sInput));
                            // The result filter compares L.Result with the cboResult value, which
                            // uses the raw code and not the translated label shown in the body.
                            sInput = wfXml.XmlFunctions.gsGetXMLText(sParams, "cboResult");
                            sSQLClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sSQLClause, "L.Result=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sInput), dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sInput));
                            sInput = wfXml.XmlFunctions.gsGetXMLText(sParams, "txtOpportunityID");
                            sSQLClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sSQLClause, "L.OpportunityID=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sInput), dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sInput));
                            // A competitor filter keeps only leads joined to that competitor. A
                            // partner filter matches only the transfer whose date equals the
                            // lead's TransferDate, so leads passed to that partner on another date
                            // drop out.
                            sInput = wfXml.XmlFunctions.gsGetXMLText(sParams, "txtCompetitorID");
                            sSQLClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sSQLClause, "LC.CompetitorID=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sInput), dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sInput));
                            sInput = wfXml.XmlFunctions.gsGetXMLText(sParams, "txtPartnerID");
                            sSQLClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sSQLClause, "LT.PartnerID=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sInput), dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sInput));
                            sInput = wfXml.XmlFunctions.gsGetXMLText(sParams, "txtRepresentativeID");
                            sSQLClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sSQLClause, "L.RepresentativeID=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sInput), dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sInput));

                            // Rechteprüfungs-Klausel hinzufügen
                            string sPermissionClause = wfPermission.gsGetEntityPermissionClause(oClientInfo, "Addresses");
                            if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sPermissionClause))
                            {
                                // The permission clause names the table tdAddresses. Its
                                // references are rewritten to "a." so they apply to the lead's
                                // address A, the same alias the AddressNumber column is read from,
                                // and not to A_1, A_2 or A_3.
                                sPermissionClause = wfString.Replace(sPermissionClause, "tdAddresses.", "a.", true);
                                sSQLClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sSQLClause, sPermissionClause);
                            }

                            return sSQLClause;
}
#endregion
}}
