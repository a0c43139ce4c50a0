/*
 * Reports one calendar year of employee leave requests, grouped per employee, with a running
 * balance of remaining vacation days. msGetTables and msGetClause supply the shared FROM and WHERE
 * text for the page count, the body and the group footer, so all three see the same rows. The body
 * sorts by employee and start date and then walks each page. On the first row of each employee it
 * seeds the balance from the carry-over, the annual entitlement and earlier absences in the
 * selection, and then each row applies its own days to that balance. The group footer sums the
 * days per employee.
 */
using System.Text;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Reporting.HRM
{
    public class EmployeeAbsences : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
    {
        /// <summary>
        /// Counts the rows matched by the shared tables and clause. Integer division turns the
        /// count into whole pages, so 21 rows with a page size of 10 give 20 / 10 + 1 = 3 pages.
        /// </summary>
        public int glGetRptPageCount(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            // Records gemäss Filterkriterien holen              
            var l = Sys.Data.DataMethods.glGetDBCount(oClientInfo, msGetTables(), msGetClause(oClientInfo, sParams), "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (l > 0)
            {
                var lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                return (l - 1) / lPageSize + 1;
            }

            return 0;
        }

        public wfIRptInterface.clsRptFooter goGetRptFooter(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null; // Kein Footer
        }

        public wfIRptInterface.clsRptFooter goGetRptGroupFooter(Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // -----------------------------------------------
            // Diese Funktion gibt den Innenteil des Footers zurück
            // -----------------------------------------------

            // Instanz
            var oRptFooter = new wfIRptInterface.clsRptFooter();


            // Neue Zeile erzeugen
            oRptFooter.gAddItem(string.Empty, wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignCenter);
            oRptFooter.gAddItem(string.Empty, wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignCenter);
            // The footer row has eleven cells, one under each header column. The label sits under
            // "Ende" and the total under "Dauer".
            oRptFooter.gAddItem(Sys.Main.Dictionary.gsTranslate(oClientInfo, $"Urlaubstage"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignCenter);

            // Filtern nach MitarbeiterKalenderTag
            var sClauseWhere = msGetClause(oClientInfo, sParams);

            // ID des Mitarbeiters in die WHERE-Criteria einbauen
            if (!sClauseWhere.Contains("e.EmployeeID="))
                sClauseWhere = sClauseWhere.gsClauseAnd( "e.EmployeeID=") + vntGroupValue.glCInt();

            // Daten abholen

            var cValue = Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "SUM(AbsenceDayCount*(-SubstractFromTotal))", msGetTables(), sClauseWhere, 0.0M, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            oRptFooter.gAddItem(cValue.gsFormatNumber(), wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignCenter);
            // Seven empty cells follow the four before them, making eleven in total.
            for (short i = 0; i <= 6; i++)
                oRptFooter.gAddItem(string.Empty, wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignCenter);

            return oRptFooter;
        }

        public wfIRptInterface.clsRptHeader goGetRptHeader(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            // -----------------------------------------------
            // Diese Funktion gibt den Innenteil des Headers zurück
            // -----------------------------------------------

            // Instanz
            var oRptHeader = new wfIRptInterface.clsRptHeader();

            // The eleven columns name their source fields. LeaveEntitlement and
            // RemainingVacationDays are not stored columns; grsGetRptBody fills them in for each
            // row.
            oRptHeader.gAddItem("80", "Urlaubsanspruch", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft, "LeaveEntitlement");
            oRptHeader.gAddItem("130", "Beginn", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft, "AbsenceStartDate", 32);
            oRptHeader.gAddItem("130", "Ende", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft, "AbsenceEndDate", 32);
            oRptHeader.gAddItem("60", "Dauer", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignCenter, "AbsenceDayCount");
            oRptHeader.gAddItem("80", "Restanspruch", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignCenter, "RemainingVacationDays");
            oRptHeader.gAddItem("100", "Typ", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft, "AbsenteeismTypeDesc", 512);
            oRptHeader.gAddItem("100", "Status", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft, "s.StatusDesc", 512);
            oRptHeader.gAddItem("150", "Vertretung", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft, "a1.Name1", 512);
            oRptHeader.gAddItem("150", "Genehmigt", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft, "a2.Name1", 512);
            oRptHeader.gAddItem("*", "Beschreibung", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft, "MemoText", 512);
            oRptHeader.gAddItem("200", "Begründung für Abweichung", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft, "DeviationReason", 512);

            // Tabellenspalten übersetzen
            oRptHeader.gbTranslateDescriptions(oClientInfo);

            return oRptHeader;
        }

        public Sys.Data.Recordset grsGetRptBody(Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
        {
            // The empty-string columns LeaveEntitlement, AbsenceDays and RemainingVacationDays are
            // placeholders that the loop below overwrites. SubstractFromTotal and AbsenceDayCount
            // are selected because the balance calculation needs them.
            var sbSELECT = new StringBuilder("e.EmployeeID AS RptGroupValue,'' AS LeaveEntitlement,");
            sbSELECT.Append("AbsenceStartDate,AbsenceEndDate,'' AS AbsenceDays,'' AS RemainingVacationDays,t.AbsenteeismTypeDesc,");
            sbSELECT.Append("s.StatusDesc,a1.Name1,a2.Name1,lr.MemoText,lr.DeviationReason,t.SubstractFromTotal,AbsenceDayCount");

            var tables = msGetTables();
            var sClauseWhere = msGetClause(oClientInfo, sParams);
            // Sorting by employee and then by start date is required for the running balance. The
            // loop assumes all rows of one employee are adjacent and in date order.
            var sSQLOrderBy = "lr.EmployeeID,AbsenceStartDate";

            var lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            var rs = Sys.Data.DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sbSELECT.ToString(), tables, sClauseWhere, string.Empty, sSQLOrderBy, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (!rs.EOF)
            {
                // Aktuelles Kalenderjahr
                var iYear = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtCalendarYear").glCInt();

                decimal cBalance = 0;

                // The ID starts at 0, so the first row of every page reseeds the balance.
                int iEmployeeID = 0;
                while (!rs.EOF)
                {
                    rs["AbsenceDays"].Value = rs["AbsenceDayCount"].cValue.gsFormatNumber();
            
                    // Restanspruch berechnen
                    if (iEmployeeID != rs["RptGroupValue"].lValue)
                    {
                        // Restanspruch des laufenden Mitarbeiters
                        iEmployeeID = rs["RptGroupValue"].lValue;

                        // Übertrag vom Vorjahr
                        cBalance = dorrador.BusinessTasks.HRMEmployeeAbsences.EmployeeAbsencesTools.gcGetCarryoverVacationDays(oClientInfo, iEmployeeID, iYear) +
                                   dorrador.BusinessTasks.HRMEmployeeAbsences.EmployeeAbsencesTools.gcGetAnnualVacationEntitlement(oClientInfo, iEmployeeID, iYear);

                        // Mutationen vor der Selektionsperiode berücksichtigen
                        decimal cOtherAbsences = Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "SUM(AbsenceDayCount*SubstractFromTotal)", tables, sClauseWhere
                                .gsClauseAnd($"AbsenceStartDate<{rs["AbsenceStartDate"].dtValue.gs2Sql()}")
                                .gsClauseAnd($"lr.EmployeeID={iEmployeeID}"), 0.0M, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        cBalance += cOtherAbsences;
                    }

                    // Restanspruch abzüglich Anwesenheitstage
                    var cRemTemp = cBalance + rs["AbsenceDayCount"].cValue * rs["SubstractFromTotal"].lValue;

                    rs["LeaveEntitlement"].Value = cBalance.gsFormatNumber();
                    rs["RemainingVacationDays"].Value = cRemTemp.gsFormatNumber();

                    // The remainder of this row becomes the opening entitlement of the employee's
                    // next row.
                    cBalance = cRemTemp;

                    rs.MoveNext();
                }
                
            }

            return rs;
        }

        public string gsGetRptCaption(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            var iPlanningYear = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtCalendarYear").glCInt();
            return $"{Sys.Main.Dictionary.gsTranslate(oClientInfo, "Kalenderjahr")}: {iPlanningYear.ToString()}";
        }

        public string gsGetRptInfoString(Sys.Data.ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {

            switch (nInfoString)
            {
                case wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle:
                    var iPlanningYear = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtCalendarYear").glCInt();
                    var iGroupItemID = Sys.Xml.XmlFunctions.glGetXMLTextValue(sParams, "RptGroupValue");
                    // Titles each group with the employee's entity description and the carry-over
                    // vacation days for the chosen calendar year.
                    return $"{Sys.Main.Dictionary.gsTranslate(oClientInfo, "Mitarbeiter")}: {Sys.Main.Entities.gsGetEntityDesc(oClientInfo, "Employees", iGroupItemID, 3)}; {Sys.Main.Dictionary.gsTranslate(oClientInfo, "Resturlaubstage Vorjahr")}: {dorrador.BusinessTasks.HRMEmployeeAbsences.EmployeeAbsencesTools.gcGetCarryoverVacationDays(oClientInfo, iGroupItemID, iPlanningYear).gsCStr()}";
                case wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoNoData:
                    // When no rows are found, the message asks for a calendar year if none was
                    // given, and otherwise reports that the selection is empty.
                    if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtCalendarYear").bIsNullOrEmpty()) return Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie ein Kalenderjahr an.");
                    return Sys.Main.Dictionary.gsTranslate(oClientInfo, "Es wurden keine Datensätze für diese Selektion gefunden.");
            }

            return string.Empty;
        }

        #region 'Private Members'

        private string msGetTables()
        {

            // FROM-Clausel
            var sbTables = new StringBuilder();
            sbTables.Append("tdEmployeeLeaveRequests lr");
            sbTables.Append(" INNER JOIN tdEmployees e on e.EmployeeID = lr.EmployeeID");
            sbTables.Append(" LEFT JOIN tdAbsenteeismTypes t on t.AbsenteeismTypeID = lr.AbsenteeismTypeID");
            // The inner JOIN with its ON clause is placed inside the LEFT JOIN, so the employee
            // and address are paired first and then attached as optional. A request with no
            // replacement or approver still appears, with a1.Name1 or a2.Name1 as NULL.
            sbTables.Append(" LEFT JOIN tdEmployees e1 JOIN tdAddresses a1 on a1.AddressID = e1.AddressID on e1.EmployeeID = lr.AbsenceReplacementEmployeeID");
            sbTables.Append(" LEFT JOIN tdEmployees e2 JOIN tdAddresses a2 on a2.AddressID = e2.AddressID on e2.EmployeeID = lr.ApprovalEmployeeID");
            sbTables.Append(" LEFT JOIN tdEmployeeLeaveRequestStatus s on s.EmployeeLeaveRequestStatusID = lr.EmployeeLeaveRequestStatusID");
            return sbTables.ToString();
        }

        private string msGetClause(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            // Kalenderjahr
            var iPlanningYear = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtCalendarYear").glCInt();
            // Keeps only requests with a positive day count, a status other than 3, and a start
            // date in the chosen calendar year. The year is parsed to an integer before it is put
            // into the SQL.
            var sClauseWhere = $"AbsenceDayCount>0 AND lr.EmployeeLeaveRequestStatusID<>3 AND DATEPART(yyyy,AbsenceStartDate)=" + iPlanningYear.ToString();

            // Mitarbeiter
            var iEmployeeID = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtEmployeeID").glCInt();

            // An employee ID of 0 means no employee filter is added, so all employees are
            // included.
            if (iEmployeeID != 0)
                sClauseWhere = sClauseWhere.gsClauseAnd("lr.EmployeeID=" + iEmployeeID.ToString());

            return sClauseWhere;
        }

        #endregion
    }
}
